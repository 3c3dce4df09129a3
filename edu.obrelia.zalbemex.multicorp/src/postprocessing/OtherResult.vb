Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.resources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.util.units
Imports Microsoft.Office.Interop

Namespace postprocessing
''' <summary>
''' Not marked Serializable, unlike LoopResult and PointResult.
''' </summary>
Public Class OtherResult
    ''' <summary>
    ''' Dim at class level makes these fields Private, so only code inside OtherResult can read or
    ''' set them.
    ''' </summary>
    Dim temperature As Double
    Dim simuTime As Double
    Dim superSaturation As Double
    

    ''' <summary>
    ''' Sets nothing, so temperature, simuTime and superSaturation all start at the Double default
    ''' of 0.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
End Namespace
