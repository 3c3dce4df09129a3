Namespace props
''' <summary>
''' Water model in the steam-table convention of Keenan et al. (internal energy and entropy zero
''' for the liquid at the triple point) that also gives the apparent Gibbs energy of formation of
''' water [J/mol] under GIBBS_FREE_ENERGY. Its properties are those of IAPWS-95, which uses the
''' same reference state.
''' </summary>
Public Class KeenanWaterModel
    Inherits IAPWS_95

    Public Sub New()
        MyBase.New("Mass")
    End Sub

    Public Overrides Function calcWaterProperties(T As Double, P As Double) As Dictionary(Of String, Double)
        Dim props = MyBase.calcWaterProperties(T, P)
        ' Same reference-state shift as VolatileSpecies applies to the other water models: from the
        ' triple-point convention to G = H - TS on the formation scale (Helgeson-Kirkham values).
        Const calToJ As Double = 4.184, MW As Double = 18.0153, Tst As Double = 273.16
        Dim S0 = 15.132 * calToJ, H0 = -56290 * calToJ
        Dim S = props(ThermoNameList.ENTROPY) * MW
        Dim H = props(ThermoNameList.ENTHALPY) * MW
        props(ThermoNameList.GIBBS_FREE_ENERGY) = H - T * (S + S0) + Tst * S0 + H0
        Return props
    End Function
End Class
End Namespace
