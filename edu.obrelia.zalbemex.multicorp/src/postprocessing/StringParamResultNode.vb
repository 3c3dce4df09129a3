Imports System.Linq
Imports System.Xml.Serialization
Imports edu.obrelia.zalbemex.modeling.param

Namespace postprocessing
    ''' <summary>
    ''' result information of results node for goldsim string parameter
    ''' </summary>
    <Serializable()> Public Class StringParamResultNode
        Inherits AbstractParamResultNode
#Region "members"
        ''' <summary>
        ''' Every added string in order, duplicates kept; Categories holds one code per entry here,
        ''' at the same index.
        ''' </summary>
        Public Property Values As List(Of String)

        Private _cats As List(Of Integer)
        ''' <summary>
        ''' Maps code to text; codes run 0, 1, 2 in the order each text is first seen.
        ''' </summary>
        Private _categoryDefs As Dictionary(Of Int32, String)
#End Region

        Public Sub New(param As StringParameter)
            MyBase.New(param)

            _Values = New List(Of String)
            _cats = New List(Of Integer)
            _categoryDefs = New Dictionary(Of Int32, String)
        End Sub

        ''' <summary>
        ''' All three collections stay Nothing here; only Values is serialized, so call
        ''' calculateCategories after loading before using addValue or the category properties.
        ''' </summary>
        Public Sub New()
            'just used for the xml serializer.
        End Sub
        ''' <summary>
        ''' categories appear in this collection appear same times as values are added.
        ''' </summary>
        <XmlIgnore()>
        Public ReadOnly Property Categories As List(Of Integer)
            Get
                Return _cats
            End Get
        End Property

        ''' <summary>
        ''' This is value:integer pairs representing unique values.
        ''' </summary>
        <XmlIgnore()>
        Public ReadOnly Property CategoryDefinitions As Dictionary(Of Int32, String)
            Get

                Return _categoryDefs
            End Get
        End Property
        ''' <summary>
        ''' add the given value
        ''' </summary>
        Public Overrides Sub addValue(value As Object)
            Dim valStr As String = CType(value, String)
            _Values.Add(valStr)

            'check to see if the category already exists, then use this value as the category...
            'if not, increment the max category value and add to the categoryDefs dictionary
            Dim metaValue As Integer
            If Not _categoryDefs.Values().Contains(valStr) Then
                ' Codes are never removed, so Count is the next unused code: with "A" and "B"
                ' stored, a new "C" gets 2.
                Dim val As Integer = _categoryDefs.Count
                _categoryDefs.Add(val, valStr)
            End If

            ' Each text is stored once, so this finds exactly one code; adding "A", "B", "A" gives
            ' Categories 0, 1, 0.
            metaValue = (From kvp In _categoryDefs Where kvp.Value = valStr Select kvp.Key).FirstOrDefault
            _cats.Add(metaValue)

            ' Listeners run after both lists have grown, so they see Values and Categories of
            ' equal length.
            notifyListenersItemsChanged()
        End Sub

        ''' <summary>
        ''' calculates Category codes as they are found... Unclear whether these values will match up across scenarios??
        ''' </summary>
        Public Sub calculateCategories()
            If _Values IsNot Nothing Then
                ' Rebuilt from scratch, so codes follow the current order of Values; another node
                ' can give the same text a different code if its values arrive in a different
                ' order.
                _cats = New List(Of Integer)
                _categoryDefs = New Dictionary(Of Int32, String)
                For Each x As String In _Values
                    'check to see if the category already exists, then use this value as the category...
                    'if not, increment the max category value and add to the categoryDefs dictionary
                    Dim metaValue As Integer
                    If Not _categoryDefs.Values().Contains(x) Then
                        Dim val As Integer = _categoryDefs.Count
                        _categoryDefs.Add(val, x)
                    End If

                    metaValue = (From kvp In _categoryDefs Where kvp.Value = x Select kvp.Key).FirstOrDefault
                    _cats.Add(metaValue)
                Next x
            End If
        End Sub

        ''' <summary>
        ''' get all values added, here the value type is object.
        ''' </summary>
        Public Overrides Function getValues() As Object()
            Return _Values.Cast(Of Object).ToArray()
        End Function

        ''' <summary>
        ''' get a copy of values added in double type. This function should only
        ''' be called when the corresponding goldsim parameter is a double type parameter.
        ''' </summary>
        Public Overrides Function getDoubleValues() As Double()
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' get a copy of values added in sting type.
        ''' </summary>
        Public Overrides Function getStringValues() As String()
            Return _Values.ToArray
        End Function

        ''' <summary>
        ''' Returns a dictionary of lists, one for each character value and a sepearte list
        ''' with all the corresponding vals in the order added.
        ''' </summary>
        Public Function getScatterData(xVals As IEnumerable(Of Double)) As Dictionary(Of String, List(Of Double))
            Dim ret As Dictionary(Of String, List(Of Double))
            Try
                Dim _xVals As List(Of Double) = xVals.ToList
                ' Works on copies, so trimming below leaves the stored categories untouched.
                Dim _cats As List(Of Integer) = Categories.ToArray().ToList()

                ' Pairs by position and drops the tail of the longer sequence: 5 categories and 3
                ' x values use only the first 3 of each.
                If _cats.Count > _xVals.Count Then
                    _cats = _cats.GetRange(0, _xVals.Count)
                ElseIf _xVals.Count > _cats.Count Then
                    _xVals = _xVals.GetRange(0, _cats.Count)
                End If
                Dim ecmp = _cats.Count = _xVals.Count
                If Not ecmp Then Throw New Exception("get range was done improperly.")
                Dim labelVals As New Dictionary(Of String, List(Of Double))
                For i = 0 To _cats.Count - 1
                    Dim icat = _cats(i)
                    Dim y As Double = _xVals(i)

                    ' Grouped by text, not code: categories 0, 1, 0 with x 1.5, 2.0, 3.5 and codes
                    ' {0:"A", 1:"B"} give A: [1.5, 3.5], B: [2.0].
                    Dim label As String = Me.CategoryDefinitions(icat)
                    If Not labelVals.ContainsKey(label) Then labelVals.Add(label, New List(Of Double))
                    labelVals(label).Add(y)
                Next
                ret = labelVals
            Catch ex As Exception
                Trace.WriteLine("Could not get data for string parameter " + Me.ParamName, TraceEventType.Error.ToString)
                ret = New Dictionary(Of String, List(Of Double))
            End Try
            Return ret
        End Function

    End Class
End Namespace
