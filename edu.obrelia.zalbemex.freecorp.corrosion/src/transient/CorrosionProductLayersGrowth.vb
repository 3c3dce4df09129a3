'This class aims to calculate the thickness and porosity changes of the corrosion product layers.
Namespace transient
''' <summary>
''' Performs one time step at construction. initialize derives saturation and precipitation values
''' for nodes 0 to 2, then calculate advances porosity and both layer thicknesses for node 2 only.
''' The porosity array is the caller's array rather than a copy, so updates to porosity(2) are
''' visible to the caller.
''' </summary>
Public Class CorrosionProductLayersGrowth
    Private crc As ChemicalReactionConstant
    ''' <summary>
    ''' concSpecies is indexed as (species, node). The code pairs species 11 with species 3 for
    ''' FeCO3 and with species 6 for FeS.
    ''' </summary>
    Private concSpecies(20, 2), CR, Delta_t As Double
    Private Delta_delta_scale As Double = 0.0
    Private Delta_delta_scale_m As Double = 0.0
    ''' <summary>
    ''' Delta_x divides the ATOV values and is multiplied back in the precipitation rates, so it
    ''' cancels out of those rates.
    ''' </summary>
    Public Delta_x As Double = 0.000001
    Public porosity(2), Delta_scale,
        Tortuosity(2), ATOV_FeCO3(2), ATOV_FeS(2), SS_FeCO3(2), SS_FeS(2),
        prmm_FeCO3(2), Prmm_FeS(2), ST_FeCO3(2), ST_FeS(2), Delta_scale_m,
            fraction_FeCO3(2), fraction_FeS(2) As Double
    Public Sub New(ByVal crc As ChemicalReactionConstant, ByVal conc(,) As Double, ByVal CR As Double,
                   ByVal porosity() As Double,
                   ByVal Delta_scale As Double, ByVal delta_scale_m As Double,
        ByVal Delta_t As Double)
        Me.crc = crc
        concSpecies = conc
        Me.CR = CR
        Me.porosity = porosity
        Me.Delta_scale = Delta_scale
        Me.Delta_scale_m = delta_scale_m
        Me.Delta_t = Delta_t
        calculate()
    End Sub
    Public Sub calculate()
        initialize()
        ' When both saturations exceed 1, FeS takes precedence and FeCO3 is skipped. One branch
        ' always runs, so Tortuosity(2) is set before it is used below.
        If SS_FeS(2) > 1.0 Or SS_FeCO3(2) > 1.0 Then
            If SS_FeS(2) > 1.0 Then
                fraction_FeS(2) = 1.0
                fraction_FeCO3(2) = 0.0
                porosity_FeS_time()
            ElseIf SS_FeS(2) <= 1.0 And SS_FeCO3(2) > 1.0 Then
                fraction_FeS(2) = 0.0
                fraction_FeCO3(2) = 1.0
                porosity_FeCO3_time()
            End If
            ' 3.1536E+07 equals 365 * 24 * 3600 and turns the yearly CR into a per-step thickness;
            ' CR = 1 with Delta_t = 86400 adds about 2.74E-06. The second thickness scales that by
            ' 1 / (porosity * tortuosity), so at porosity 0.25 (tortuosity 0.5) it grows 8 times
            ' faster.
            Delta_delta_scale = CR * 0.001 / 3.1536E+07 * Delta_t
            Delta_scale += Delta_delta_scale
            Delta_delta_scale_m = Delta_delta_scale / (porosity(2) * Tortuosity(2))
            Delta_scale_m += Delta_delta_scale_m
        Else
            porosity = porosity
            Delta_scale = Delta_scale
            Delta_scale_m = Delta_scale_m
        End If
    End Sub
    Public Sub initialize()
        For i = 0 To 2
            ' FeCO3 uses porosity^1.5 and FeS uses porosity^2 in the area-to-volume term; both
            ' terms vanish at porosity 0 and 1.
            ATOV_FeCO3(i) = porosity(i) ^ 1.5 * (1.0 - porosity(i)) / Delta_x
            ATOV_FeS(i) = porosity(i) ^ 2 * (1 - porosity(i)) / Delta_x
            SS_FeCO3(i) = (concSpecies(3, i) * concSpecies(11, i) / crc.Ksp_FeCO3)
            'SS_FeS is "S2⁻" spieces as reaction and leaching concentration, not "HS⁻" or "H2S"
            SS_FeS(i) = (concSpecies(6, i) * concSpecies(11, i) / crc.Ksp_FeS_S)
            ' Precipitation rates are rescaled to a yearly thickness rate and divided by the solid
            ' fraction, so ST compares them directly with CR. CR = 0 or porosity = 1 makes these
            ' divisions infinite or NaN.
            prmm_FeCO3(i) = PrFECO3(concSpecies(3, i), concSpecies(11, i), ATOV_FeCO3(i)) * 0.001 * 116.0 / 3900.0 * 365.0 * 24.0 * 3600.0 * 1000.0 / (1.0 - porosity(i))
            Prmm_FeS(i) = PrFES(concSpecies(6, i), concSpecies(11, i), ATOV_FeS(i)) * 0.001 * 87.911 / 4200.0 * 365.0 * 24.0 * 3600.0 * 1000.0 / (1.0 - porosity(i))
            ST_FeCO3(i) = prmm_FeCO3(i) / CR
            ST_FeS(i) = Prmm_FeS(i) / CR
        Next i
    End Sub
    Public Sub porosity_FeCO3_time()
        Dim rd, porosity_intial As Double
        rd = 5000
        porosity_intial = porosity(2)
        ' Explicit update with rate factor rd: corrosion growth minus precipitation. The result
        ' may not exceed the starting porosity, so porosity never rises (a computed 0.4 from 0.3
        ' stays 0.3), and it is then held within 0.001 to 0.999.
        porosity(2) = porosity(2) + rd * Delta_t * (CR * 0.001 / 3.1536E+07 * (1 - porosity(2)) - PrFECO3(concSpecies(3, 2), concSpecies(11, 2), ATOV_FeCO3(2)) * 0.001 * 116.0 / 3900.0)
        If porosity(2) > porosity_intial Then
            porosity(2) = porosity_intial
        End If
        If (porosity(2) < 0.001) Then
            porosity(2) = 0.001
        ElseIf (porosity(2) > 0.999) Then
            porosity(2) = 0.999
        End If
        Tortuosity(2) = Tortuositycalc(porosity(2))
    End Sub
    Public Sub porosity_FeS_time()
        Dim rd, porosity_initial As Double
        porosity_initial = porosity(2)
        rd = 50000
        ' Same scheme as porosity_FeCO3_time, but with a larger rd and Delta_t applied inside each
        ' term.
        porosity(2) = porosity(2) + rd * (CR * (1 - porosity(2)) * 0.001 / 3.1536E+07 * Delta_t - PrFES(concSpecies(6, 2), concSpecies(11, 2), ATOV_FeS(2)) * 0.001 * 87.911 / 4200.0 * Delta_t)
        If porosity(2) > porosity_initial Then
            porosity(2) = porosity_initial
        End If
        If (porosity(2) < 0.001) Then
            porosity(2) = 0.001
        ElseIf (porosity(2) > 0.999) Then
            porosity(2) = 0.999
        End If
        Tortuosity(2) = Tortuositycalc(porosity(2))
    End Sub
    ''' <summary>
    ''' Tortuosity is the square root of porosity, floored at 0.0003. After the 0.001 porosity clamp
    ''' the root is at least about 0.0316, so the porosity_*_time paths never reach the floor.
    ''' </summary>
    Function Tortuositycalc(proc As Double) As Double
        Dim a As Double
        a = proc ^ (0.5)
        If (a < 0.0003) Then
            a = 0.0003
        End If
        Tortuositycalc = a
    End Function
    ''' <summary>
    ''' The rate is zero unless the ion product exceeds Ksp_FeS_S. Above it, Ksp * (product / Ksp -
    ''' 1) reduces to product - Ksp, giving Delta_x * ATOV * akr_FeS * (product - Ksp).
    ''' </summary>
    Function PrFES(conc_S As Double, conc_Fe As Double, ATOV As Double) As Double
        Dim fes As Double
        fes = 0.0
        If (conc_S * conc_Fe > crc.Ksp_FeS_S) Then
            fes = Delta_x * ATOV * crc.akr_FeS * crc.Ksp_FeS_S * (conc_S * conc_Fe / crc.Ksp_FeS_S - 1.0)
        Else
            fes = 0.0
        End If
        PrFES = fes
    End Function
    ''' <summary>
    ''' Partial derivative of the PrFES rate with respect to iron concentration; like the rate, it
    ''' is zero when the solution is not supersaturated.
    ''' </summary>
    Function dPrFeSdFe(conc_S As Double, conc_Fe As Double, ATOV As Double) As Double
        Dim dFeSdFe As Double
        dFeSdFe = 0.0
        If (conc_S * conc_Fe > crc.Ksp_FeS_S) Then
            dFeSdFe = ATOV * Delta_x * crc.akr_FeS * conc_S
        Else
            dFeSdFe = 0.0
        End If
        dPrFeSdFe = dFeSdFe
    End Function
    Function dPrFeSdS(conc_S As Double, conc_Fe As Double, ATOV As Double) As Double
        Dim dFeSdS As Double
        dFeSdS = 0.0
        If (conc_S * conc_Fe > crc.Ksp_FeS_S) Then
            dFeSdS = ATOV * Delta_x * crc.akr_FeS * conc_Fe
        Else
            dFeSdS = 0.0
        End If
        dPrFeSdS = dFeSdS
    End Function
    ''' <summary>
    ''' Same supersaturation form as PrFES, using Ksp_FeCO3 and akr_FeCO3.
    ''' </summary>
    Function PrFECO3(conc_CO3 As Double, conc_Fe As Double, ATOV As Double) As Double
        Dim fec As Double
        fec = 0.0
        If (conc_CO3 * conc_Fe > crc.Ksp_FeCO3) Then
            fec = ATOV * Delta_x * crc.akr_FeCO3 * crc.Ksp_FeCO3 * (conc_CO3 * conc_Fe / crc.Ksp_FeCO3 - 1)
        Else
            fec = 0.0
        End If
        PrFECO3 = fec
    End Function
    ''' <summary>
    ''' Partial derivatives of the PrFECO3 rate: each one is the other concentration times ATOV *
    ''' Delta_x * akr_FeCO3, and it is zero below saturation.
    ''' </summary>
    Function dPrFECO3dFe(conc_CO3 As Double, conc_Fe As Double, ATOV As Double) As Double
        Dim dFeCO3dFe As Double
        dFeCO3dFe = 0.0
        If (conc_CO3 * conc_Fe > crc.Ksp_FeCO3) Then
            dFeCO3dFe = ATOV * Delta_x * crc.akr_FeCO3 * conc_CO3
        Else
            dFeCO3dFe = 0.0
        End If
        dPrFECO3dFe = dFeCO3dFe
    End Function
    Function dPrFECO3dCO3(conc_CO3 As Double, conc_Fe As Double, ATOV As Double) As Double
        Dim dFeCO3dCO3 As Double
        dFeCO3dCO3 = 0.0
        If (conc_CO3 * conc_Fe > crc.Ksp_FeCO3) Then
            dFeCO3dCO3 = ATOV * Delta_x * crc.akr_FeCO3 * conc_Fe
        Else
            dFeCO3dCO3 = 0.0
        End If
        dPrFECO3dCO3 = dFeCO3dCO3
    End Function
End Class
End Namespace
