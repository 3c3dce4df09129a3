' Computes mass-transfer quantities for each species in a transient corrosion model: corrected
' diffusivities, flow mass-transfer coefficients, scale-layer coefficients, their combined value
' and film thicknesses. The constructor stores the flow geometry and water properties, fills the
' reference diffusivities with a default, and then runs calculateconstant. That method fills the
' public arrays through getKm, getKs and getKT. Because getKs and getKT read cplg.Delta_scale_m
' each time they run, the arrays match the scale thickness only as of the last calculateconstant
' call.
Imports edu.obrelia.zalbemex.freecorp.corrosion.transient


Namespace transient
Public Class MassTransferConstants
    Private t As Double
    Private et As GlobalData.equipmentType
    Private velocity, diam, rpm As Double
    Private waterviscosity As Double '[m2/s]
    Private waterdensity As Double '[kg/m3]
    Private diffTcorrection As Double
    Private pCo2 As Double
    Private ionic As Double
    Public Diffref(20) As Double, Diff(20) As Double
    Public km(20) As Double, Delta_m(20) As Double, kT(20) As Double, ks(20) As Double
    Public Delta_x As Double, Delta_r As Double
    Private crc As ChemicalReactionConstant
    Private cplg As CorrosionProductLayersGrowth

    Public Sub New(ByVal crc As ChemicalReactionConstant, ByVal cplg As CorrosionProductLayersGrowth, ByVal et As GlobalData.equipmentType, ByVal velocity As Double, ByVal rpm As Double, ByVal diam As Double, ByVal diffTCorr As Double, ByVal waterdensity As Double, ByVal waterviscosity As Double)
        Me.crc = crc
        Me.cplg = cplg
        Me.et = et
        Me.velocity = velocity
        Me.diam = diam
        Me.rpm = rpm
        diffTcorrection = diffTCorr
        Me.waterdensity = waterdensity
        Me.waterviscosity = waterviscosity
        ' Sets all 21 slots to 1e-9, so indices that calculateconstant does not assign (14 to 20)
        ' keep this default and still yield finite coefficients in its loop.
        Diffref = Enumerable.Repeat(0.000000001, 21).ToArray()
        calculateconstant()
    End Sub

    Public Sub calculateconstant()
        'Diff 0-CO2, 1-H2CO3, 2-HCO3-, 3-CO32-, 4-H2S, 5-HS-, 6-S2-, 7-HAc, 8-Ac-, 9-H+, 10-OH-, 11-Fe2+

        Diffref(0) = 1.9600000000000002E-09
        Diffref(1) = 2.0E-09
        Diffref(2) = 1.105E-09
        Diffref(3) = 9.2000000000000006E-10
        Diffref(10) = 9.3100000000000001E-09
        Diffref(9) = 5.2599999999999998E-09
        Diffref(4) = 1.6100000000000001E-09
        Diffref(5) = 2.0E-09
        Diffref(6) = 2.0E-09
        Diffref(7) = 1.24E-09
        Diffref(8) = 1.0889999999999999E-09
        Diffref(11) = 7.2E-10
        Diffref(12) = 1.334E-09
        Diffref(13) = 2.032E-09

        ' Runs over all 21 slots, so ks and kT are refreshed for every species against the current
        ' scale thickness.
        For i As Integer = 0 To 20 Step 1
            Diff(i) = Diffref(i) * diffTcorrection
            km(i) = getKm(Diff(i))
            ks(i) = getKs(Diff(i))
            kT(i) = getKT(Diff(i))
            ' Film thickness is diffusivity over km; if km is 0 (an equipment type not handled in
            ' getKm), Double division makes this infinite.
            Delta_m(i) = Diff(i) / km(i)
        Next

        ' The grid step is one percent of the film thickness of species 10, and the reaction
        ' length uses Diff(1) with crc.kb_CO2_hy, so crc must already hold that constant.
        Delta_x = 0.01 * Delta_m(10)
        Delta_r = (Diff(1) / (crc.kb_CO2_hy)) ^ 0.5
    End Sub

    Public Function getKm(ByVal Diff_i As Double) As Double
        Select Case et
            Case GlobalData.equipmentType.RCE
                ' Each branch raises velocity*diam*density/viscosity and viscosity/density/Diff_i
                ' to fitted powers and then scales by Diff_i/diam.
                Return 0.0791 * (velocity * diam * waterdensity / waterviscosity) ^ 0.7 * (waterviscosity / waterdensity / Diff_i) ^ 0.356 * Diff_i / diam
            Case GlobalData.equipmentType.pipeline
                Return 0.0165 * (velocity * diam * waterdensity / waterviscosity) ^ 0.86 * (waterviscosity / waterdensity / Diff_i) ^ 0.33 * Diff_i / diam
            Case GlobalData.equipmentType.stirBar
                ' For the stir bar, the speed in the first group is the tip speed diam/2*rpm/60
                ' rather than the stored velocity.
                Return 1.482201 * (diam / 2.0 * rpm / 60.0 * diam * waterdensity / waterviscosity) ^ 0.551096 * (waterviscosity / waterdensity / Diff_i) ^ 0.190522 * Diff_i / diam
            Case Else
                Return 0.0
        End Select

    End Function

    Public Function getKs(ByVal Diff_i As Double) As Double
        Dim KS_ As Double, rateLimit As Double = 0.1111111111111111

        ' With no scale, Ks is 0, meaning no scale resistance. Otherwise it is the diffusivity
        ' over the scale thickness, floored at rateLimit*km. Example: D=1e-9 and thickness 1e-5
        ' give 1e-4; with km=1e-3 the floor of 1.11e-4 applies.
        If (cplg.Delta_scale_m > 0) Then
            KS_ = Diff_i / cplg.Delta_scale_m
            If KS_ < rateLimit * getKm(Diff_i) Then KS_ = rateLimit * getKm(Diff_i)
        Else
            KS_ = 0.0
        End If

        Return KS_

    End Function

    Public Function getKT(ByVal Diff_i As Double) As Double
        Dim KT_ As Double, rateLimit As Double = 0.1
        'note that when corrosion product layer is thicker Ks will decrease
        If cplg.Delta_scale_m > 0 Then
            ' Combines km and ks in series, then floors the result at a tenth of km. Example:
            ' km=1e-3 and ks=1.11e-4 give 1/(1000+9000)=1e-4.
            KT_ = 1.0 / (1.0 / getKm(Diff_i) + 1.0 / getKs(Diff_i))
            If KT_ < rateLimit * getKm(Diff_i) Then KT_ = rateLimit * getKm(Diff_i)
        Else
            KT_ = getKm(Diff_i)
        End If
        Return KT_

    End Function


End Class
End Namespace
