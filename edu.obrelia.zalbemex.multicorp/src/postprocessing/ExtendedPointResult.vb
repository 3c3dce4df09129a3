Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.units

Namespace postprocessing
    'This class is to add one more column to the pointResult for in-line display of CO2 or O2 partial pressure
    'Also to add the functionality of being displayed in the line graph in the vertical axis
    <Serializable()> Public Class ExtendedPointResult
        Inherits PointResult
        ''' <summary>
        ''' Input parameter values stay as text, kept apart from graph and non-graph data, and
        ''' getValue looks here last.
        ''' </summary>
        Dim inputParamValue As New Hashtable
        <NonSerialized()> Dim fileCulture As Globalization.CultureInfo

        ''' <summary>
        ''' Column layout: 0–2 go to non-graph data, the next numOfInputParams are inputs, and the
        ''' rest are graph data. For example, with 2 inputs, columns 3 and 4 are inputs and columns
        ''' 5 onward are graphed. curDataStr must be at least as long as parameterNames.
        ''' </summary>
        Public Sub New(ByVal parameterNames() As String, ByVal curDataStr() As String, ByRef culture As Globalization.CultureInfo, ByVal numOfInputParams As Int32)
            fileCulture = culture

            For i As Int32 = 0 To 2 'the first three: type, time, nIter
                nonGraphData.Add(parameterNames(i), curDataStr(i))
            Next
            'from the fourth on, the next numOfInputParams columns are input parameters
            For i As Int32 = 3 To 3 + numOfInputParams - 1
                inputParamValue.Add(parameterNames(i), curDataStr(i))
            Next
            For i As Int32 = 3 + numOfInputParams To parameterNames.Length - 1
                Try
                    graphData.Add(parameterNames(i).Trim, Double.Parse(curDataStr(i), culture.NumberFormat))
                Catch ex As FormatException
                    nonGraphData.Add(parameterNames(i).Trim, curDataStr(i))
                End Try
            Next

        End Sub

        ''' <summary>
        ''' Lookup order is graph, then non-graph, then input. An unknown name returns 0, because
        ''' the Hashtable gives Nothing.
        ''' </summary>
        Public Overrides Function getValue(ByVal paramName As String) As Double
            If graphData.ContainsKey(paramName) Then
                Return CDbl(graphData(paramName))
            ElseIf nonGraphData.ContainsKey(paramName) Then
                ' Non-numeric text, such as the type column, makes CDbl throw
                ' InvalidCastException.
                Return CDbl(nonGraphData(paramName))
            Else
                Dim inputText As Object = inputParamValue(paramName)
                If inputText Is Nothing Then Return 0
                Return Double.Parse(CStr(inputText), fileCulture)
            End If
        End Function

    End Class
End Namespace
