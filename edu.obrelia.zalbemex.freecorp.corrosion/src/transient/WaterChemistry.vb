' Holds the bulk water concentrations in column 0 of concSpecies, using the same species indices
' as the mass-transfer code. calculatebulkConc computes them from pHb, partial pressures, acetic
' acid ppm and iron input. importBulkConc instead copies them from a ChemistryModel. The
' constructor stores the inputs and computes the values at once, and importBulkConc may later
' overwrite them. Both paths share the same iron fallback and upper cap and set pH(0) from pHb.
Imports edu.obrelia.zalbemex.freecorp.corrosion.transient
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace transient
Public Class WaterChemistry
    Public concSpecies(20, 2) As Double, pH(2) As Double
    Public pHb As Double, pCO2 As Double, HAcPPM, pH2S As Double, FePPM As Double
    Private Fetag As Boolean
    Private crc As ChemicalReactionConstant

    Public Sub New(ByVal crc As ChemicalReactionConstant, ByVal pHb As Double, ByVal pCO2 As Double, ByVal hacPPM As Double, ByVal pH2S As Double, ByVal FePPM As Double, ByVal Fetag As Boolean, ByVal concspecies(,) As Double)
        Me.crc = crc
        Me.pHb = pHb
        Me.pCO2 = pCO2
        Me.HAcPPM = hacPPM
        Me.pH2S = pH2S
        Me.FePPM = FePPM
        Me.Fetag = Fetag
        ' Arrays are reference types, so the caller's array is shared rather than copied, and bulk
        ' values written here are seen by the caller.
        Me.concSpecies = concspecies
        calculatebulkConc()
    End Sub

    Public Sub calculatebulkConc()
        'pH
        pH(0) = pHb
        ' Dividing pHb by -0.4343 and exponentiating gives 10^-pHb. Example: pHb=4 gives
        ' exp(-9.21), about 1e-4.
        concSpecies(10, 0) = Math.Exp(pHb / -0.4343)
        ' Depends on slot 10, so it must follow the line above.
        concSpecies(9, 0) = crc.Kwa_H2O / concSpecies(10, 0)

        'gas reactions
        concSpecies(0, 0) = pCO2 * crc.K_CO2_sol
        ' Each carbonate step derives from the previous slot, and the charged steps divide by slot
        ' 10, so the order of these lines matters.
        concSpecies(1, 0) = crc.K_CO2_hy * concSpecies(0, 0)
        concSpecies(2, 0) = crc.K_CO2_ca * concSpecies(1, 0) / concSpecies(10, 0)
        concSpecies(3, 0) = crc.K_CO2_bi * concSpecies(2, 0) / concSpecies(10, 0)

        ' Converts ppm to the stored unit. Example: 600 ppm gives 600/60/1000 = 0.01.
        concSpecies(7, 0) = HAcPPM / 60 / 1000
        concSpecies(8, 0) = crc.K_HAc_ha * concSpecies(7, 0) / concSpecies(10, 0)

        concSpecies(4, 0) = pH2S * crc.K_H2S_sol
        concSpecies(5, 0) = crc.K_H2S_hs * concSpecies(4, 0) / concSpecies(10, 0)
        concSpecies(6, 0) = crc.K_H2S_hsa * concSpecies(5, 0) / concSpecies(10, 0)

        'aqueous Fe++
        If Fetag Then
            '***note the unit of input FePPM changes from [ppm] to []
            concSpecies(11, 0) = FePPM / 55.84 / 10 ^ 6 * 1000
        ElseIf Not Fetag Then
            ' Without a given iron level, Fe2+ comes from the solubility products of whichever
            ' gases are present. If both pressures are 0, slot 11 keeps whatever the supplied
            ' array already held.
            If pH2S > 0 And pCO2 > 0 Then
                ' Takes the lower of the sulfide-limited and ten-times-carbonate-limited values.
                concSpecies(11, 0) = Math.Min(crc.Ksp_FeS_S / concSpecies(6, 0), 10 * crc.Ksp_FeCO3 / concSpecies(3, 0))
            ElseIf pH2S > 0 And pCO2 = 0 Then
                concSpecies(11, 0) = crc.Ksp_FeS_S / concSpecies(6, 0)
            ElseIf pCO2 > 0 And pH2S = 0 Then
                concSpecies(11, 0) = 10 * crc.Ksp_FeCO3 / concSpecies(3, 0)
            End If
        End If
        ' Both sources of slot 11 are capped here. Example: FePPM 55.84 with Fetag gives
        ' 55.84/55.84/1e6*1000 = 0.001, which is below the cap and kept.
        If concSpecies(11, 0) > 0.00895415472779369608876 Then concSpecies(11, 0) = 0.00895415472779369608876

    End Sub

    Public Sub importBulkConc(ByVal chem As edu.obrelia.zalbemex.multicorp.basemodel.ChemistryModel)
        ' pH(0) is taken from the stored pHb and not derived from the imported slot 10, so the two
        ' may differ.
        pH(0) = Me.pHb
        Me.concSpecies(10, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_H)
        Me.concSpecies(9, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_OH)

        Me.concSpecies(0, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_CO2)
        Me.concSpecies(1, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_H2CO3)
        Me.concSpecies(2, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_HCO3)
        Me.concSpecies(3, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_CO3)


        Me.concSpecies(7, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_HAC)
        Me.concSpecies(8, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_AC)


        Me.concSpecies(4, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_H2S)
        Me.concSpecies(5, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_HS)
        Me.concSpecies(6, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_S2)
        ' Slots 12 and 13 are filled only on this import path; calculatebulkConc leaves them
        ' untouched.
        Me.concSpecies(12, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_NA)
        Me.concSpecies(13, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_Cl)
        'aqueous Fe++
        If Fetag Then
            Me.concSpecies(11, 0) = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_FE2)
        ElseIf Not Fetag Then
            If pH2S > 0 And pCO2 > 0 Then
                ' Uses the imported slots 6 and 3. If one is 0, a positive Ksp gives an infinite
                ' quotient, Math.Min then picks the other term, and the cap below bounds any
                ' infinite result.
                concSpecies(11, 0) = Math.Min(crc.Ksp_FeS_S / concSpecies(6, 0), 10 * crc.Ksp_FeCO3 / concSpecies(3, 0))
            ElseIf pH2S > 0 And pCO2 = 0 Then
                concSpecies(11, 0) = crc.Ksp_FeS_S / concSpecies(6, 0)
            ElseIf pCO2 > 0 And pH2S = 0 Then
                concSpecies(11, 0) = 10 * crc.Ksp_FeCO3 / concSpecies(3, 0)
            End If
        End If
        If concSpecies(11, 0) > 0.00895415472779369608876 Then concSpecies(11, 0) = 0.00895415472779369608876

    End Sub

End Class
End Namespace
