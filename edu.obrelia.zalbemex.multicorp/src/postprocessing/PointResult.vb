' Splits one row of a point-result table into numeric and text fields keyed by column name, and
' returns values or 2D points by name. When the case's corrosion model has the WellCorp model
' name, the constructor treats the first column as text; otherwise it treats the first three as
' text. Every later column is parsed with the given culture and is kept as text only if parsing
' fails.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.resources
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.util.units


Namespace postprocessing
<Serializable()> _
Public Class PointResult

    Protected graphData As Hashtable
    Protected nonGraphData As Hashtable

    Public Sub New()
        graphData = New Hashtable
        nonGraphData = New Hashtable
    End Sub

    ''' <summary>
    ''' Duplicate column names make Hashtable.Add throw an ArgumentException, which the
    ''' FormatException handlers do not catch. The leading text columns keep their names untrimmed,
    ''' while later names are trimmed.
    ''' </summary>
    Public Sub New(ByVal parameterNames As String(), ByVal curDataStr As String(), ByRef culture As System.Globalization.CultureInfo)
        Me.New()
        Dim cc As CorrosionModel = DataController.getCorrosionCase.getModel(NameList.MODEL_NAME_CORROSION_MODEL)
        If Not cc Is Nothing AndAlso cc.ModelName = NameList.MODEL_NAME_WELLCORP_CORROSION Then
            nonGraphData.Add(parameterNames(0), curDataStr(0))
            For i As Integer = 1 To parameterNames.Length - 1
                Try
                    graphData.Add(parameterNames(i).Trim, Double.Parse(curDataStr(i), culture.NumberFormat))
                Catch ex As FormatException
                    nonGraphData.Add(parameterNames(i).Trim, curDataStr(i))
                End Try
            Next
        Else
            For i As Integer = 0 To 2
                nonGraphData.Add(parameterNames(i), curDataStr(i))
            Next
            For i As Integer = 3 To parameterNames.Length - 1
                Try
                    graphData.Add(parameterNames(i).Trim, Double.Parse(curDataStr(i), culture.NumberFormat))
                Catch ex As FormatException
                    nonGraphData.Add(parameterNames(i).Trim, curDataStr(i))
                End Try
            Next
        End If



    End Sub

    Function getFlowPattern() As String
        Return CType(nonGraphData.Item(NameList.FLOW_PATTERN), String)
    End Function
    Function getGraphData() As Hashtable
        Return graphData
    End Function

    ''' <summary>
    ''' Numeric fields are checked first. A name found only among the text fields has its string
    ''' converted to Double on return, which throws for non-numeric text.
    ''' </summary>
    Overridable Function getValue(ByVal paramName As String) As Double
        If graphData.ContainsKey(paramName) Then
            Return graphData.Item(paramName)
        Else
            Return nonGraphData.Item(paramName)
        End If
    End Function

    Function getNonGraphvalue(ByVal paramName As String) As String
        Return nonGraphData.Item(paramName)
    End Function

    ''' <summary>
    ''' Both coordinates go through getValue, so either one may come from a text field.
    ''' </summary>
    Function getPoint(ByVal xName As String, ByVal yName As String) As Point2D

        Return New Point2D(Me.getValue(xName), Me.getValue(yName))
    End Function

    Function getNonGraphData() As Hashtable
        Return nonGraphData
    End Function

End Class
End Namespace
