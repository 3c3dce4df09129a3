Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.units

Namespace param
    Public Class DataColumnMapParameter
        Inherits VaryingParameter
        ' This class models a specific type of input parameter that has only one value and used to map the calculated dependent data into a column of the independent
        ' data read from input file. The information contained in the parameter includes column name, column unit, and whether/how should the dependent column be modified,
        ' and whether the data are frozen or ongoing. 
        Private _columnName As String = "" 'Column name in the independent data
        Private _columnUnits() As Unit  ' a set of units that can be chosen from in the form of units
        Public Property UnitSystem As String
        Private _action As String = "" ' indicating how to modify/transform the dependent data
        Private _frozen As Boolean = False 'flag indicating whether the data from the dependent parameter are dynamic or frozen
        ' Property indicating the column name
        Public Property ColumnName As String
            Get
                Return _columnName
            End Get
            Set(value As String)
                _columnName = value
            End Set
        End Property
        ' Property indicating the set of units
        Public ReadOnly Property ColumnUnits As Unit()
            Get
                Return _columnUnits
            End Get
        End Property
        ' Return the unit selected in the map
        Public ReadOnly Property ColumnUnit As Unit
            Get
                ' Returns Nothing both when no unit list exists and when the index is past its
                ' end.
                If _columnUnits Is Nothing Then
                    Return Nothing
                ElseIf mCurrentUnitIndex < _columnUnits.Count Then
                    Return _columnUnits(mCurrentUnitIndex)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public Sub New(ByRef user As AbstractModel, name As String)
            MyBase.New(user, name)
            mCurrentUnitIndex = 0
        End Sub
		Public Sub New(ByRef user As AbstractModel, para As AbstractParameter)
			MyBase.New(user, para.ParamName) ' set the parameter name of this class
            mParam = para  ' set the dependent parameter
            If TypeOf mParam Is Parameter Then ' if the dependent parameter is numerical parameter
                _columnUnits = CType(mParam, Parameter).getParameterUnits() 'set column units
            Else ' otherwise, set the current unit to null
                _columnUnits = Unit.getUnits(UnitType.NULLTYPE)
            End If
			' Pipe roughness gets METER appended as an extra choice. For example, 3 units grow to
			' 4 and METER sits at index 3.
			If mParam.ParamName = NameList.PIPE_ROUGHNESS Then
                ReDim Preserve _columnUnits(_columnUnits.Length)
                _columnUnits(_columnUnits.Length - 1) = Unit.METER
            End If
            mCurrentUnitIndex = 0
        End Sub
        ' Override setValue method
		Public Overrides Sub setValue(v As Object, Optional calculate As Boolean = True, Optional checkHardLimit As Boolean = True, Optional checkSoftLimit As Boolean = False, Optional suppressLimitWarnings As Boolean = False)
            ' In this class, the value is modeled as a string array containing column name, column unit, modifying action, and frozen flag
            Dim val() As Object = v 'convert the value into Object array
			If val.Count > 0 Then 'if there is at least 1 value
                ' assign value to column name
                If Not val(0).Equals(_columnName) Then
                    _columnName = val(0)
                End If
            End If
            If val.Count > 1 Then 'if there are 2 values
                ' assign the value to column unit
                If Not IsDBNull(val(1)) Then
                    If mCurrentUnitIndex < 0 OrElse mCurrentUnitIndex >= _columnUnits.Length OrElse Not val(1).Equals(_columnUnits(mCurrentUnitIndex)) Then
                        ' The unit is matched by its name. A name not in the list keeps the
                        ' current index.
                        Dim foundIndex As Integer = Array.IndexOf(_columnUnits.Select(Function(x) x.getName()).ToArray(), val(1))
                        If foundIndex >= 0 Then mCurrentUnitIndex = foundIndex
                    End If
                End If
            End If
			If val.Count > 2 Then ' if there are three values
                ' assign the value to the modifying action
                _action = If(IsDBNull(val(2)), "", val(2))
            End If
            If val.Count > 3 Then 'if there are four values
                ' assign the value to the frozen flag
                _frozen = Boolean.Parse(val(3))
            End If
            ' Every call marks the model modified and notifies listeners, even if nothing changed.
            ' No recalculation happens whatever calculate says.
            If mUser IsNot Nothing Then mUser.setModified(True)
            notifyListeners("") 'finally, notify the listener
            
        End Sub
        ' Override the getValue, getStringValue methods
		Public Overrides Function getValue() As Object
			' With an empty unit list, the name of Unit.NULL is reported in place of a selected
			' unit.
			If _columnUnits.Count > 0 Then ' if the current parameter represent a numerical parameter
				Return {_columnName, _columnUnits(mCurrentUnitIndex).getName(), _action, _frozen.ToString}  'return the value as an array
			Else
				Return {_columnName, Unit.NULL.getName, _action, _frozen.ToString} 'return value as an array
			End If
		End Function
		Public Overrides Function getStringValue() As String
			Return _columnName & "," & If(_columnUnits.Count > 0, _columnUnits(mCurrentUnitIndex).getName, Unit.NULL.getName) & "," & _action & "," & _frozen.ToString
		End Function
		''' <summary>
		''' A mapping has no numeric value, so this always returns 0.
		''' </summary>
		Public Overrides Function getDoubleValue() As Double
            Return 0
        End Function
        Public Overrides Function getIntegerValue() As Integer
            Return 0
        End Function

        ' This method is used to reset the mapping
        Public Sub resetMapping()
            _columnName = ""
            mCurrentUnitIndex = 0
            _action = ""
            _frozen = False
        End Sub
        Public Overrides Function Clone(user As AbstractModel) As AbstractParameter
            ' This function clones the current parameter
            Dim cloneParam = New DataColumnMapParameter(user, mParam) ' create a new parameter
            cloneParam._columnName = _columnName 'clone information from this parameter
            cloneParam.mCurrentUnitIndex = mCurrentUnitIndex
            cloneParam._action = _action
            cloneParam._frozen = _frozen
            Return cloneParam

        End Function
        Public Overrides Sub createParameterAttributes()
            ' Override the method
            MyBase.createParameterAttributes() 'call the method of the super class
            Dim val() As String = getValue() 'get the parameter's value as string
            ' Generate the input attributes of the parameter
            paramAttributes.Add(New XAttribute("currentValue", String.Join(",", val)))
        End Sub
        Public Overrides Sub readParamInputAttributes()
            ' Override the method
            MyBase.readParamInputAttributes() 'call the method of the super class
            If mParamInputNode Is Nothing Then Exit Sub
            If mParamInputNode.Attribute("currentValue") IsNot Nothing Then
                ' Parse the attributes of the parameter's parameter input
                Dim values As String() = splitStoredValue(mParamInputNode.Attribute("currentValue").Value)
                ' Set the value of the parameter
                setValue(values)
            End If
        End Sub

        ''' <summary>
        ''' The fields of a saved value. A column name may hold commas: the last three fields are
        ''' the unit, action and frozen flag.
        ''' </summary>
        Public Shared Function splitStoredValue(ByVal text As String) As String()
            Dim values As String() = text.Split(",")
            If values.Length > 4 Then values = (New String() {String.Join(",", values.Take(values.Length - 3))}).Concat(values.Skip(values.Length - 3)).ToArray()
            Return values
        End Function

        Public Overrides Sub ValidateRange()
            ' We ignore this process for this parameter 
        End Sub

        Public Overrides Sub writeInExcel(sheet As Microsoft.Office.Interop.Excel.Worksheet, row As Integer, column As Integer)
            ' This parameter is not output in the spreadsheet
        End Sub
    End Class

End Namespace
