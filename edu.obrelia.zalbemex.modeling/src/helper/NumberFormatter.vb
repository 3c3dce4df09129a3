Imports edu.obrelia.zalbemex.modeling.globalization

Namespace helper
Public Class NumberFormatter
    Public Shared Function getProperDisplayOfDouble(d As Double) As String
        ' Zero and magnitudes above 0.01 get two decimals (12.345 → 12.35); others, including 0.01
        ' itself, get scientific form such as 5.00e-003.
        If Math.Abs(d) > 0.01 Or Math.Abs(d) = 0 Then
            Return d.ToString("F2", Translator.CurrentCulture)
        Else
            Return d.ToString("e2", Translator.CurrentCulture)
        End If
    End Function
End Class
End Namespace
