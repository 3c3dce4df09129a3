Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.util.units

Namespace helper
''' <summary>
''' Differs from base DateColumn because column of names, with differing datatype, can be kept in sync with respect to both
''' header name and datatype by accessing column based on parameter name instead of header name.
''' 
''' This column may represent input parameb name, output parameter name, and calculated parameter name.
''' 
''' Holds the parameter this column represents. Instance of this column with parameter should be held by any object
''' that would need to read or modify the values associated with the headers of this column.
''' </summary>
''' <remarks>
''' Differs from base DateColumn because column of names, with differing datatype, can be kept in sync with respect to both
''' header name and datatype by accessing column based on parameter name instead of header name.
''' 
''' This column may represent input parameb name, output parameter name, and calculated parameter name.
''' 
''' Holds the parameter this column represents. Instance of this column with parameter should be held by any object
''' that would need to read or modify the values associated with the headers of this column.
''' </remarks>
Public MustInherit Class AbstractParameterDataColumn : Inherits DataColumn : Implements INotifier

    ''' <summary>
    ''' The constructor that takes a parameter sets this. After the parameterless constructor it
    ''' stays Nothing until assigned, and getCSVHeaderText and Clone need it.
    ''' </summary>
    Public Property Parameter As AbstractParameter
    Public Property ColumnType As ColType = ColType.Calculated

    Public Enum ColType
        User
        Calculated
        Mixed
        ResultCol
    End Enum

    ''' <summary>
    ''' Same instance is used to bind to Grid columns, it is used to decide if columns are shown in Grid
    ''' </summary>
    Private _visibility As Boolean = True

    Public Property IsVisible() As Boolean
        Get
            Return _visibility
        End Get
        Set(ByVal value As Boolean)
            ' Listeners are notified even when the value does not change, and only
            ' ParameterDataColumnListener instances receive the call.
            _visibility = value
            notifyListenersColumnVisibilityChanged()
        End Set
    End Property

    Private Sub notifyListenersColumnVisibilityChanged()
        If Not _listeners Is Nothing Then
            For Each lstn As IListener In _listeners
                Dim columnListener As ParameterDataColumnListener = TryCast(lstn, ParameterDataColumnListener)
                If Not columnListener Is Nothing Then columnListener.onColumnVisibilityChanged()
            Next
        End If
    End Sub

    Friend Sub New(param As AbstractParameter)
        Me.Parameter = param
        ' The column name is copied from the parameter once, at construction.
        ColumnName = Me.Parameter.ParamName
    End Sub

    ''' <summary>
    ''' Default no parameter constructor used by the Parameter SDC to publish cloned columns. Each instance of
    ''' this column type must be cloneable. Because this class and the datatype cannot be specified, the clone method
    ''' must be overidden & implemented in each extending class.
    ''' </summary>
    ''' <remarks></remarks>
	Public Sub New()
	End Sub

    ''' <summary>
    ''' Returns the name of the parameter this column represent to be used in writing the column headers to csv.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getCSVHeaderText() As String
        ' Uses the base unit, not the current one, so the file always holds base-unit numbers
        ' whatever the display unit. The unit is omitted when the base unit is Unit.NULL.
        If TypeOf Me.Parameter Is Parameter Then
            Dim param As Parameter = DirectCast(Me.Parameter, Parameter)
            If Not param.getParameterBaseUnit() Is Unit.NULL Then
                Return String.Format("{0} ({1})", param.ParamName, param.getBaseUnitName())
            Else
                Return param.ParamName
            End If
        Else
            Return Me.Parameter.ParamName
        End If
    End Function

    ''' <summary>
    ''' Returns the string representation of the parameter held by appended with its unit.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function getDisplayHeaderText() As String
        Return Me.Parameter.DisplayName
    End Function

    ''' <summary>
    ''' Returns the value keeping the necessary unit conversion into view and returning string representation.
    ''' </summary>
    ''' <param name="val"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function getProperDisplayValue(ByVal val As Object) As String
        Return val.ToString()
    End Function

    ''' <summary>
    ''' Input is string value that is to be parsed into appropriate datatype. Extending class can also convert units to
    ''' base unit value that can be stored in datatable.
    ''' </summary>
    ''' <param name="val"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function parseValue(ByVal val As Object) As Object
        Return val
    End Function

    ''' <summary>
    ''' Each call appends one entry to each of the three lists, so they stay aligned by index. The
    ''' group may be Nothing, and calling twice with the same values adds a duplicate.
    ''' </summary>
    Public Sub mapToParameter(modelType As String, paramName As String, Optional paramGroupName As String = Nothing)
        Me._isParamMapCol = True
        If Me._mapModelType Is Nothing Then Me._mapModelType = New List(Of String)
        If Me._mapParamGroup Is Nothing Then Me._mapParamGroup = New List(Of String)
        If Me._mapParamName Is Nothing Then Me._mapParamName = New List(Of String)
        Me._mapModelType.Add(modelType)
        Me._mapParamGroup.Add(paramGroupName)
        Me._mapParamName.Add(paramName)
    End Sub

    ''' <summary>
    ''' Resets the lists to Nothing, so the Mapping properties return Nothing, not empty lists, when
    ''' the column is unmapped.
    ''' </summary>
    Public Sub clearParameterMapping()
        Me._mapModelType = Nothing
        Me._mapParamGroup = Nothing
        Me._mapParamName = Nothing
        Me._isParamMapCol = False
    End Sub

    Private _isParamMapCol As Boolean = False
    Public ReadOnly Property IsParamMapColumn As Boolean
        Get
            Return Me._isParamMapCol
        End Get
    End Property

    Private _mapModelType As List(Of String)
    Private _mapParamGroup As List(Of String) = Nothing
    Private _mapParamName As List(Of String) = Nothing
    ''' <summary>
    ''' These return the internal lists themselves, so changes made through them alter this column's
    ''' mapping.
    ''' </summary>
    Public ReadOnly Property MappingModelType As List(Of String)
        Get
            Return Me._mapModelType
        End Get
    End Property
    Public ReadOnly Property MappingParamGroup As List(Of String)
        Get
            Return Me._mapParamGroup
        End Get
    End Property
    Public ReadOnly Property MappingParamName As List(Of String)
        Get
            Return Me._mapParamName
        End Get
    End Property


    Public ReadOnly Property IsResultCol As Boolean
        Get
            Return Me.ColumnType = ColType.ResultCol
        End Get
    End Property


#Region "Listener"
    Private _listeners As List(Of IListener)
    Public Sub registerListener(vl As IListener) Implements INotifier.registerListener
        If _listeners Is Nothing Then _listeners = New List(Of IListener)
        If Not _listeners.Contains(vl) Then _listeners.Add(vl)
    End Sub

    Public Sub removeListener(vl As IListener) Implements INotifier.removeListener
        If Not _listeners Is Nothing AndAlso _listeners.Contains(vl) Then
            _listeners.Remove(vl)
        End If
    End Sub

    Public Sub notifyListeners(msg As String) Implements INotifier.notifyListeners
        'nothing to notify here
    End Sub

    Public Sub clearListener() Implements INotifier.clearListener
        If Not _listeners Is Nothing Then
            _listeners.Clear()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Returns a  and clones the underlying parameter as well.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function Clone() As AbstractParameterDataColumn
        ' The new column shares this column's Parameter object and takes its name from the
        ' parameter. The mapping is rebuilt into new lists, and listeners are not copied.
        Dim rtn As AbstractParameterDataColumn = ParamDataColumnFactory.createColumn(Me.Parameter)
        If Me._mapModelType IsNot Nothing AndAlso Me._mapModelType.Count > 0 Then
            For i = 0 To Me._mapModelType.Count - 1
                rtn.mapToParameter(Me._mapModelType(i), Me._mapParamName(i), Me._mapParamGroup(i))
            Next
        End If
        rtn.IsVisible = Me.IsVisible
        rtn.ColumnType = Me.ColumnType
        rtn.ReadOnly = Me.ReadOnly
        Return rtn
    End Function

End Class
End Namespace
