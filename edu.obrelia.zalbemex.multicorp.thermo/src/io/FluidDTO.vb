' Holds a fluid's temperature, pressure and per-phase mole amounts keyed by component name, and
' converts them to and from JSON through System.Text.Json.
Imports System.Text.Json
Namespace io
Public Class FluidDTO
#Region "Properties"
    Public Property Temperature As Double
    Public Property Pressure As Double
    Public Property GasMoles As Dictionary(Of String, Double)
    Public Property OilMoles As Dictionary(Of String, Double)
    Public Property WaterMoles As Dictionary(Of String, Double)
#End Region

#Region "JSON"
    Public Function toJSON() As String
        Dim jsonStr As String = JsonSerializer.Serialize(Me)
        Return jsonStr
    End Function
    Public Shared Function fromJSON(jsonStr As String) As FluidDTO
        ' Returns Nothing for the JSON literal null, throws on malformed text, and leaves absent
        ' phase dictionaries as Nothing.
        Dim obj As FluidDTO = JsonSerializer.Deserialize(Of FluidDTO)(jsonStr)
        Return obj
    End Function


#End Region
End Class
End Namespace
