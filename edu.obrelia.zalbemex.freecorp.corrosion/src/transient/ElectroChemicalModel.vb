Imports System.Math
Namespace transient
    Public Class ElectroChemicalModel
        Public ke_Fe As Double
        Public i_Fe As Double
        Public io_Fe As Double
        Public iref_Fe As Double
        Public tref_Fe As Double
        Public Erev_Fe As Double
        Public ActivEnergy_Fe As Double
        Public b_Fe As Double
        Public ke_HPlus As Double
        Public i_HPlus As Double
        Public io_HPlus As Double
        Public iref_HPlus As Double
        Public concref_HPlus As Double
        Public tref_HPlus As Double
        Public Erev_HPlus As Double
        Public ActivEnergy_HPlus As Double
        Public b_HPlus As Double
        Public ke_H2S As Double
        Public i_H2S As Double
        Public io_H2S As Double
        Public iref_H2S As Double
        Public concref_H2S As Double
        Public tref_H2S As Double
        Public Erev_H2S As Double
        Public ActivEnergy_H2S As Double
        Public b_H2S As Double
        Public ke_HAc As Double
        Public i_HAc As Double
        Public io_HAc As Double
        Public iref_HAc As Double
        Public concref_HAc As Double
        Public tref_HAc As Double
        Public Erev_HAc As Double
        Public ActivEnergy_HAc As Double
        Public b_HAc As Double
        Public ke_H2O As Double
        Public i_H2O As Double
        Public io_H2O As Double
        Public iref_H2O As Double
        Public iref_H2O_H2S As Double
        Public iref_H2O_H2CO3 As Double
        Public tref_H2O As Double
        Public Erev_H2O As Double
        Public ActivEnergy_H2O As Double
        Public ActivEnergy_H2O_H2S As Double
        Public b_H2O As Double
        Public ke_H2CO3 As Double
        Public i_H2CO3 As Double
        Public io_H2CO3 As Double
        Public iref_H2CO3 As Double
        Public concref_H2CO3 As Double
        Public tref_H2CO3 As Double
        Public Erev_H2CO3 As Double
        Public ActivEnergy_H2CO3 As Double
        Public b_H2CO3 As Double
        Public lgEcorr As Double
        Public mratio As Double
        Public i_net As Double
        Public ilimreactionH2CO3 As Double
        Public flowfactor As Double
        Public kf_CO2_hys As Double = 0.0, kb_CO2_hys As Double = 0.0
        Public Ecorr As Double
        Public CR As Double
        Dim pH_old(2) As Double


        Private Delta_t As Double
        Private wc As WaterChemistry
        Private ms As MassTransferConstants
        Private crc As ChemicalReactionConstant
        Private cplg As CorrosionProductLayersGrowth

        Public Sub New(wc As WaterChemistry, cplg As CorrosionProductLayersGrowth, ms As MassTransferConstants, crc As ChemicalReactionConstant, CR As Double, pH() As Double, Delta_t As Double)
            Me.wc = wc
            Me.cplg = cplg
            Me.ms = ms
            Me.crc = crc
            Me.CR = CR
            ' Arrays are reference types, so pH_old is the caller's array itself, not a copy.
            Me.pH_old = pH
            Me.Delta_t = Delta_t
            ' Order matters. calculateConstant sets ke_*, b_* and kf/kb_CO2_hys, which the
            ' bisection reads. Major_species_Egrad reads every concSpecies(i, 2) and so must run
            ' last.
            calculateConstant()
            SurfacepH() '// call bisection
            ' This re-solves the surface concentrations at the stored surface pH. It also leaves
            ' Ecorr and the currents from the last bisection evaluation.
            LUMatrix(wc.pH(2))
            CurrentDensity_cathodic(Ecorr)
            CurrentDensity_anodic(Ecorr)
            Major_species_Egrad()

        End Sub

        Private Sub Major_species_Egrad()
            Const ieqn = 3, nn = ieqn - 1
            Dim v(nn, nn), b(0 To nn) As Double, indx(0 To nn) As Integer
            v(0, 0) = ms.kT(12)
            ' F/RT is 38.9 per volt at 25 °C. Rows 0 and 1 give the migration term opposite signs.
            v(0, 2) = ms.kT(12) * 96485 / (8.3143 * (273.15 + crc.temp)) * wc.concSpecies(12, 0)
            v(1, 1) = ms.kT(13)
            v(1, 2) = -ms.kT(13) * 96485 / (8.3143 * (273.15 + crc.temp)) * wc.concSpecies(13, 0)
            v(2, 0) = GlobalData.Zcharge(12)
            v(2, 1) = GlobalData.Zcharge(13)
            b(0) = ms.kT(12) * wc.concSpecies(12, 0)
            b(1) = ms.kT(13) * wc.concSpecies(13, 0)
            b(2) = 0
            'solve for potential gradient
            For i = 0 To 20
                ' Row 2 is electroneutrality. The charge of species 0..20 at the surface, other than
                ' the unknowns 12 and 13, goes to the right-hand side.
                If i <> 12 AndAlso i <> 13 Then
                    b(2) = b(2) - GlobalData.Zcharge(i) * wc.concSpecies(i, 2)
                End If
            Next
            ' D is passed ByVal, so the permutation sign is not returned.
            LUDCMP(v, ieqn, indx, 1)
            LUBKSB(v, ieqn, indx, b)

            wc.concSpecies(12, 2) = b(0)
            wc.concSpecies(13, 2) = b(1)
            GlobalData.potentialGradient(2) = b(2)
        End Sub

        Public Sub SurfacepH()
            Const tolerance As Double = 10 ^ -7
            Dim pHmin As Double = 2.0
            Dim pHmax As Double = 10.0
            Dim pHmidd As Double
            ' For steps longer than 0.011, the search is limited to the previous surface pH plus
            ' or minus 0.5. A root that has moved further than that is not found.
            If Delta_t > 11 * 0.001 Then
                pHmin = pH_old(2) - 0.5
                pHmax = pH_old(2) + 0.5
            End If
            Dim fpHmin As Double
            Dim fpHmidd As Double
            Dim fpHmax As Double
            ' Each pass calls fx_Hplus twice, and each call solves a 10x10 system. From a width of
            ' 8 it takes 27 halvings to get below 1e-7 (8/2^27 = 6e-8); from a width of 1 it takes
            ' 24. If f keeps one sign over the whole bracket, the result ends up at one of the
            ' bracket ends.
            While (pHmax - pHmin) > tolerance
                pHmidd = pHmin
                fpHmin = fx_Hplus(pHmidd)
                pHmidd = (pHmax + pHmin) / 2
                fpHmidd = fx_Hplus(pHmidd)
                If fpHmin * fpHmidd > 0 Then
                    pHmin = pHmidd
                    pHmax = pHmax
                Else
                    pHmax = pHmidd
                End If
            End While
            wc.pH(2) = pHmidd
        End Sub

        ''' <summary>
        ''' Side effects: each call overwrites concSpecies(*, 2), Ecorr, lgEcorr, all the current
        ''' densities and concSpecies(11, 2). The final state is the state of the last pH tried.
        ''' </summary>
        Public Function fx_Hplus(surfacepH As Double) As Double
            LUMatrix(surfacepH) '// call matrix to get H+ concentration at gammament i von E
            'calculate current density and overpotential
            lgEcorr = ((ke_HPlus * (wc.concSpecies(10, 2) / concref_HPlus) ^ 1 +
                       ke_H2S * (wc.concSpecies(4, 2) / concref_H2S) ^ 0.2 +
                       ke_HAc * (wc.concSpecies(7, 2) / concref_HAc) ^ 0.5 +
                       ke_H2CO3 * (wc.concSpecies(1, 2) / concref_H2CO3) ^ 0.5 +
                       ke_H2O) / ke_Fe) ^ (1 / (1 + mratio))
            ' Closed-form corrosion potential. Equating i_Fe to the summed cathodic currents gives
            ' E = b_HPlus * log10((S/ke_Fe)^(1/(1+mratio))), where S is the sum in the brackets.
            ' Porosity cancels from both sides. This only holds while every cathodic Tafel slope
            ' equals b_HPlus, which is true now because all of them divide by 0.5.
            Ecorr = Log(lgEcorr) / Log(10) * b_HPlus
            CurrentDensity_cathodic(Ecorr)
            CurrentDensity_anodic(Ecorr)
            ' net Current density
            Dim f = i_HPlus + i_H2S + i_H2O + i_HAc + i_H2CO3 -
                    ms.kT(10) * (wc.concSpecies(10, 0) - wc.concSpecies(10, 2)) * 1000 * 96485 -
                    ms.kT(4) * (wc.concSpecies(4, 0) - wc.concSpecies(4, 2)) * 1000 * 96485 -
                    ms.kT(7) * (wc.concSpecies(7, 0) - wc.concSpecies(7, 2)) * 1000 * 96485 +
                    ms.kT(9) * (wc.concSpecies(9, 0) - wc.concSpecies(9, 2)) * 1000 * 96485 -
                    ms.kT(6) * (wc.concSpecies(6, 2) - wc.concSpecies(6, 0)) * 1000 * 96485 -
                    ms.kT(1) * (wc.concSpecies(1, 0) - wc.concSpecies(1, 2)) * 96485 * 1000 -
                    ms.kT(3) * (wc.concSpecies(3, 2) - wc.concSpecies(3, 0)) * 96485 * 1000 -
                    ms.kT(0) * (wc.concSpecies(0, 0) - wc.concSpecies(0, 2)) * 1000 * 96485
            If cplg.Delta_scale > 0 Then
                ' Scale growth consumes charge-balance flux in proportion to the covered fraction
                ' (1 - porosity).
                f = f - (1 - cplg.porosity(2)) * CR * cplg.fraction_FeCO3(2) / 1.16 / 2 / 4.143 -
                (1 - cplg.porosity(2)) * CR * cplg.fraction_FeS(2) / 1.16 / 2 / 2.918
            End If
            ' The surface value is the bulk value plus the anodic dissolution flux divided by
            ' 2*96485*kT(11)*1000. When a scale is present, the next assignment replaces this
            ' value.
            wc.concSpecies(11, 2) = (cplg.porosity(2) * ke_Fe * 10 ^ (Ecorr / b_Fe) / 2 / 96485 + ms.kT(11) * wc.concSpecies(11, 0) * 1000) / (ms.kT(11) * 1000)
            If cplg.Delta_scale > 0 Then
                wc.concSpecies(11, 2) = (cplg.porosity(2) * ke_Fe * 10 ^ (Ecorr / b_Fe) / 2 / 96485 + ms.kT(11) * wc.concSpecies(11, 0) * 1000 - (1 - cplg.porosity(2)) * CR * cplg.fraction_FeCO3(2) * 0.001 / 31536000 * 3900 / 0.116 - (1 - cplg.porosity(2)) * CR * cplg.fraction_FeS(2) * 0.001 / 31536000 * 4200 / 0.087911) / (ms.kT(11) * 1000)
            End If
            f = f
            Return f
        End Function
        Public Sub LUMatrix(surface_pH As Double)
            ' H+ is fixed by the trial pH. It sits at index 10, outside the 10 unknowns 0..9
            ' solved below, so it is never overwritten.
            wc.concSpecies(10, 2) = 10 ^ -surface_pH
            Dim i As Integer
            Dim Nc As Integer = 10 'number of concentrations
            Dim A(0 To Nc - 1, 0 To Nc - 1) As Double
            Dim B(0 To Nc - 1) As Double
            Dim INDX(0 To Nc - 1) As Integer
            Dim n As Integer

            'CO2(aq)
            A(0, 0) = ms.kT(0) + kf_CO2_hys * cplg.porosity(2)
            ' The hydration and back reaction act only on the porous fraction of the surface. With
            ' kf and kb left at zero, this row becomes pure transport.
            A(0, 1) = -kb_CO2_hys * cplg.porosity(2)

            'HCO3_ 
            A(1, 0) = ms.kT(0)
            ' Rows 1, 4 and 7 balance the total transport flux of each family of related species
            ' against its bulk values. Row 1 also counts the CO2 term kT(0).
            A(1, 1) = ms.kT(1)
            A(1, 2) = ms.kT(2)
            A(1, 3) = ms.kT(3)

            'CO3 2-
            A(2, 1) = crc.K_CO2_ca
            ' This is an equilibrium row, K*x(a) - [H+]*x(b) = 0, so x(b) = K*x(a)/[H+]. Rows 3,
            ' 5, 6 and 8 have the same form.
            A(2, 2) = -wc.concSpecies(10, 2)
            'H2CO3
            A(3, 2) = crc.K_CO2_bi
            A(3, 3) = -wc.concSpecies(10, 2)

            'H2S(waq) 
            A(4, 4) = ms.kT(4)
            A(4, 5) = ms.kT(5)
            A(4, 6) = ms.kT(6)

            'HS_
            A(5, 4) = crc.K_H2S_hs
            A(5, 5) = -wc.concSpecies(10, 2)
            'S2- 
            A(6, 5) = crc.K_H2S_hsa
            A(6, 6) = -wc.concSpecies(10, 2)

            'HAc(waq)
            A(7, 7) = ms.kT(7)
            A(7, 8) = ms.kT(8)

            'Ac-
            A(8, 7) = crc.K_HAc_ha
            A(8, 8) = -wc.concSpecies(10, 2)

            'H+ 
            A(9, 9) = wc.concSpecies(10, 2)
            'B vector

            B(0) = ms.kT(0) * wc.concSpecies(0, 0)
            B(1) = ms.kT(0) * wc.concSpecies(0, 0) + ms.kT(1) * wc.concSpecies(1, 0) + ms.kT(2) * wc.concSpecies(2, 0) + ms.kT(3) * wc.concSpecies(3, 0)
            B(2) = 0
            B(3) = 0
            B(4) = ms.kT(4) * wc.concSpecies(4, 0) + ms.kT(5) * wc.concSpecies(5, 0) + ms.kT(6) * wc.concSpecies(6, 0)
            B(5) = 0
            B(6) = 0
            B(7) = ms.kT(7) * wc.concSpecies(7, 0) + ms.kT(8) * wc.concSpecies(8, 0)
            B(8) = 0
            ' With A(9, 9) = [H+], this gives x(9) = Kwa_H2O/[H+]. At pH 4 that is Kwa_H2O/1e-4.
            B(9) = crc.Kwa_H2O 'Ignore the term for products counted with concSpace(:,2) in the old grammement
            If cplg.Delta_scale > 0 Then
                ' The same scale-growth sink appears in fx_Hplus for concSpecies(11, 2), without
                ' the trailing 0.001. Change the factors together.
                B(1) = B(1) - (1 - cplg.porosity(2)) * CR * cplg.fraction_FeCO3(2) * 0.001 / 31536000 * 3900 / 0.116 * 0.001
                B(4) = B(4) - (1 - cplg.porosity(2)) * CR * cplg.fraction_FeS(2) * 0.001 / 31536000 * 4200 / 0.087911 * 0.001
            End If

            LUDCMP(A, Nc, INDX, n)
            LUBKSB(A, Nc, INDX, B)

            For i = 0 To Nc - 1
                wc.concSpecies(i, 2) = B(i)
            Next i
        End Sub
        Public Sub CurrentDensity_cathodic(E As Double)
            ' Porosity scales every current as the exposed fraction of the surface. The
            ' concentration exponents (1, 0.2, 0.5, 0.5) must match those in fx_Hplus.
            i_HPlus = ke_HPlus * cplg.porosity(2) * (wc.concSpecies(10, 2) / concref_HPlus) ^ 1 * 10 ^ (-E / b_HPlus)
            i_H2S = ke_H2S * cplg.porosity(2) * (wc.concSpecies(4, 2) / concref_H2S) ^ 0.2 * 10 ^ (-E / b_H2S)
            i_HAc = ke_HAc * cplg.porosity(2) * (wc.concSpecies(7, 2) / concref_HAc) ^ 0.5 * 10 ^ (-E / b_HAc)
            i_H2CO3 = ke_H2CO3 * cplg.porosity(2) * (wc.concSpecies(1, 2) / concref_H2CO3) ^ 0.5 * 10 ^ (-E / b_H2CO3)
            i_H2O = ke_H2O * cplg.porosity(2) * 10 ^ (-E / b_H2O)
        End Sub

        Public Sub CurrentDensity_anodic(E As Double)
            i_Fe = cplg.porosity(2) * ke_Fe * 10 ^ (E / b_Fe)
        End Sub
        Public Sub getNetCurrentDensity()
            i_net = i_Fe - i_HPlus - i_H2S - i_H2CO3 - i_H2O - i_HAc
        End Sub
        Public Sub calculateConstant()
            Dim g As New GlobalData
            'i_Fe
            Dim Csat, thetasat, iref_Fe_sat, bet_Fe As Double
            Csat = 1555440983.0
            Dim L As Double = 4
            bet_Fe = 3.83
            Dim Cb As Double = 3500000
            Dim n As Double = 4
            Dim iref_Fe_nosat As Double = 0.0
            If wc.pH2S <> 0 Then
                ' This coverage rises from 0 toward 1 with concSpecies(5, 0). For Cb*c = 1, theta
                ' = 0.5 and iref_Fe = 0.125.
                thetasat = (Cb * wc.concSpecies(5, 0)) / (1 + (Cb * wc.concSpecies(5, 0)))
                iref_Fe_sat = (1 / n * thetasat)
                iref_Fe = iref_Fe_sat
            ElseIf wc.pH2S = 0 And wc.pCO2 = 0 Then
                iref_Fe_sat = getioref_Frumkin(wc.concSpecies(9, 0), Csat, L, bet_Fe)
                iref_Fe = iref_Fe_sat
            ElseIf wc.pH2S = 0 And wc.pCO2 <> 0 Then
                ' If none of the branches matches, iref_Fe keeps its earlier value.
                iref_Fe = (1)
            End If
            tref_Fe = 20
            ActivEnergy_Fe = 37.5 'kJ/mol
            ' b = 2.303RT/(alpha*F). At 25 °C, 2.303RT/F = 0.0592 V, so b_Fe = 0.0394 V and the
            ' cathodic slopes are 0.1183 V.
            b_Fe = 2.303 * 8.3143 * (273.15 + crc.Temp) / 96485 / 1.5
            'solve for ke_Fe  
            ke_Fe = iref_Fe * Exp(-ActivEnergy_Fe * 1000 / 8.3143 *
                       (1 / (273.15 + crc.Temp) - 1 / (tref_Fe + 273.15))) * 10 ^ (0.488 / b_Fe)
            'solve for ke_HPlus based on CO2 experimental data
            iref_HPlus = 0.03
            tref_HPlus = 20
            concref_HPlus = 10 ^ -4
            ActivEnergy_HPlus = 30 'kJ/mol 
            b_HPlus = 2.303 * 8.3143 * (273.15 + crc.Temp) / 96485 / 0.5
            ' Arrhenius shift from tref to Temp; the factor is 1 at Temp = tref. For Ea = 30
            ' kJ/mol at 60 °C, exp(3608 * 0.00041) = 4.38.
            ke_HPlus = iref_HPlus * Exp(-ActivEnergy_HPlus * 1000 / 8.3143 *
                       (1 / (273.15 + crc.Temp) - 1 / (tref_HPlus + 273.15))) * concref_HPlus ^ 0.5
            ' Worked value: 0.1183/0.0394 = 3, so fx_Hplus raises the bracketed ratio to the power
            ' 1/4.
            mratio = b_HPlus / b_Fe


            'solve for ke_H2S assume alpha for h2s is 0.1based on iron sulfide report
            'Let's assume the ratio of iref_H2S/ke_HPlus is proportional to the exchange current of Fe0,
            'then iref_H2S = ke_HPlus * iref_Fe = 0.0006 A/m2
            'or 1 mm/year = 10 A/m2
            '6-month experiments found that the H2S corrosion rate is 0.6mm/year based on 0.5wt% NaCl
            iref_H2S = 0.0006
            concref_H2S = 10 ^ -4 '=0.1 wt% NaCl
            tref_H2S = 20
            ActivEnergy_H2S = 60 'kJ/mol
            b_H2S = 2.303 * 8.3143 * (273.15 + crc.Temp) / 96485 / 0.5
            ke_H2S = iref_H2S * Exp(-ActivEnergy_H2S * 1000 / 8.3143 *
                       (1 / (273.15 + crc.Temp) - 1 / (tref_H2S + 273.15))) * concref_HPlus ^ 0.5
            iref_H2CO3 = 0.014 ' A/m2


            If wc.pH2S <> 0 Then
                ' When H2S is present, the H2CO3 and HAc reference currents are cut to 20%.
                iref_H2CO3 = 0.2 * iref_H2CO3
            Else
                iref_H2CO3 = 0.014 * 1 ' A/m2  
            End If
            concref_H2CO3 = 10 ^ -4
            tref_H2CO3 = 20
            ActivEnergy_H2CO3 = 50 'kJ/mol
            b_H2CO3 = 2.303 * 8.3143 * (273.15 + crc.Temp) / 96485 / 0.5
            ke_H2CO3 = iref_H2CO3 * Exp(-ActivEnergy_H2CO3 * 1000 / 8.3143 *
                       (1 / (273.15 + crc.Temp) - 1 / (tref_H2CO3 + 273.15))) * concref_HPlus ^ 0.5
            'calculate i H2CO3 limiting
            flowfactor = (1 + Exp(-2 * ms.Delta_m(1) / ms.Delta_r)) / (1 - Exp(-2 * ms.Delta_m(1) / ms.Delta_r))
            ilimreactionH2CO3 = flowfactor * 96485 * wc.concSpecies(0, 0) * 1000 * (ms.Diff(1) * crc.K_CO2_hy * crc.kf_CO2_hy) ^ 0.5
            'need to calculate kf_CO2_hys and kb_CO2_hys to account for the scale effect on CO2 hydration rate constant and Frumkin incomplete dissociation
            'https://doi.org/10.1016/j.corsci.2018.12.005
            'https://doi.org/10.1515/zpch-2015-0721
            If wc.pCO2 > 0 Then
                ' kf_CO2_hys is chosen so that kf*LHS equals km(0)*(bulk - LHS). kb then keeps the
                ' bulk ratio kb/kf. For pCO2 <= 0, both stay at 0.
                Dim LHS As Double = (ms.km(0) * wc.concSpecies(0, 0) + ms.km(1) * wc.concSpecies(1, 0) - ilimreactionH2CO3 / (96485 * 1000)) / ms.km(0)
                kf_CO2_hys = ms.km(0) * (wc.concSpecies(0, 0) - LHS) / LHS
                kb_CO2_hys = kf_CO2_hys / crc.kf_CO2_hy * crc.kb_CO2_hy
            End If
            'solve for ke_Hac based on CO2 experimental data
            iref_HAc = 0.04
            If wc.pH2S <> 0 Then
                iref_HAc = 0.2 * iref_HAc
            Else
                iref_HAc = iref_HAc
            End If
            concref_HAc = 0.00142 ' 0.1 wt% NaCl
            tref_HAc = 20
            ActivEnergy_HAc = 55 'kJ/mol difference between HPlus or H2CO3 and HAc by NACE corrosion Ch. 5 page 15
            Erev_HAc = -2.303 * 8.3143 * (273.15 + crc.Temp) / 96485 * wc.pH(2) 'it is a product of Hplus reaction
            b_HAc = 2.303 * 8.3143 * (273.15 + crc.Temp) / 96485 / 0.5
            ke_HAc = iref_HAc * Exp(-ActivEnergy_HAc * 1000 / 8.3143 *
                       (1 / (273.15 + crc.Temp) - 1 / (tref_HAc + 273.15))) * concref_HPlus ^ 0.5

            'solve for KWater assume alpha for H2O is 0.1 and yields r=600 A/m^2
            iref_H2O = 2 * 10 ^ -5
            'https://doi.org/10.1102/1470-5732/2008/011
            iref_H2O_H2S = 0.01 * 10 ^ -4
            iref_H2O_H2CO3 = 1 * 10 ^ -4 'reasonable fit to predict the corrosion rate with kt alpha = 0.6
            tref_H2O = 20
            ActivEnergy_H2O = 30 'kJ/mol difference between HPlus and H2S see corrosion table Ch 5 page 15, energy for H2O(g)+ 2 e=H2(g) +(2 OH_) is 87kJ/mol NIST
            ActivEnergy_H2O_H2S = 90 'kJ/mol for H2S(aq) + H2O + 2e- = HS- + OH- + H2(g) -138.1 KJ/mol NIST IUPAC ID: 0072-01-2981
            Erev_H2S = -2.303 * 8.3143 * (273.15 + crc.Temp) / 96485 * wc.pH(2) 'it is a product of Hplus reaction
            b_H2O = 2.303 * 8.3143 * (273.15 + crc.Temp) / 96485 / 0.5
            'solve for ke_H2O
            If wc.pH2S <> 0 Then
                ke_H2O = iref_H2O_H2S * Exp(-ActivEnergy_H2O_H2S * 1000 / 8.3143 *
                       (1 / (273.15 + crc.Temp) - 1 / (tref_H2O + 273.15))) * concref_H2S ^ 0.1 * concref_HPlus ^ 0.5
            ElseIf wc.pH2S = 0 And wc.pCO2 = 0 Then
                ke_H2O = iref_H2O * Exp(-ActivEnergy_H2O * 1000 / 8.3143 *
                       (1 / (273.15 + crc.Temp) - 1 / (tref_H2O + 273.15))) * concref_HPlus ^ 0.5
            ElseIf wc.pH2S = 0 And wc.pCO2 > 0 Then
                ke_H2O = iref_H2O_H2CO3 * Exp(-ActivEnergy_H2O * 1000 / 8.3143 *
                       (1 / (273.15 + crc.Temp) - 1 / (tref_H2O + 273.15))) * concref_HPlus ^ 0.5
            End If
        End Sub

        Public Function getioref_Frumkin(conc As Double, Csat As Double, L As Double, a As Double) As Double
            Dim thetasat, thetaMid As Double
            Dim theta_Lower As Double = 10 ^ -8
            ' With an upper bound of 1/L, the midpoint keeps 1 - L*theta above zero.
            Dim theta_upper As Double = 1 / L
            Dim tolerance_relerror As Double = 10 ^ -1
            Dim relerror As Double
            Dim F_Lower As Double
            Dim F_Mid As Double
            Dim F_upper As Double
            Do
                thetasat = theta_Lower
                F_Lower = Csat * conc - L * thetasat / (1 - L * thetasat) * Exp(-a * L * thetasat)
                thetasat = (theta_upper + theta_Lower) / 2
                F_Mid = Csat * conc - L * thetasat / (1 - L * thetasat) * Exp(-a * L * thetasat)
                ' The loop stops on a relative residual at the lower end below 0.1, or when the
                ' midpoint can no longer split the bracket. The value returned is the last midpoint.
                relerror = Abs(F_Lower) / conc
                If thetasat <= theta_Lower OrElse thetasat >= theta_upper Then Exit Do
                If F_Lower * F_Mid > 0 Then
                    theta_Lower = thetasat
                    theta_upper = theta_upper
                Else
                    theta_upper = thetasat
                End If
            Loop Until relerror < tolerance_relerror

            Return thetasat
        End Function

        Public Shared Sub LUDCMP(ByRef A As Double(,), ByVal n As Integer, ByRef INDX() As Integer, ByVal D As Integer)
            Const NMAX As Integer = 100
            Const TINY As Double = 1.0E-20
            Dim VV(0 To NMAX) As Double ' stores implicit scaling of each row ' sig 
            Dim j, K, imax As Integer
            Dim sum, aamax, dum As Double
            ' Loop over rows to get scaling info
            D = 1
            ' INDX records the row swap chosen at each column. LUBKSB needs the same INDX and the
            ' factored A, unchanged.
            ReDim INDX(0 To n - 1)
            For i = 0 To n - 1
                aamax = 0
                For j = 0 To n - 1
                    If Abs(A(i, j)) > aamax Then
                        aamax = Abs(A(i, j))
                    End If
                Next j
                If aamax = 0 Then
                    ' singular matrix
                End If
                ' VV holds the reciprocal of each row's largest element and is used to scale pivot
                ' choice. Its size of 101 limits n.
                VV(i) = 1 / aamax
            Next i
            '    loop over columns of Crout's method... remember that
            ' this is just elimination so that U matrix is upper
            ' triangular.
            For j = 0 To n - 1
                ' This is the i<j part of the algorithm.
                If j > 0 Then
                    For i = 0 To j - 1
                        sum = A(i, j)
                        If i > 0 Then
                            For K = 0 To i - 1
                                sum = sum - A(i, K) * A(K, j)
                            Next K
                            A(i, j) = sum
                        End If
                    Next i
                    ' This is the i>=j part of the algorithm
                    ' Again, I changed A for U in this part
                End If
                aamax = 0
                For i = j To n - 1
                    sum = A(i, j)

                    If j > 0 Then
                        For K = 0 To j - 1
                            sum = sum - A(i, K) * A(K, j)
                        Next K
                        A(i, j) = sum
                    End If


                    ' This is the “pivoting part”, i.e., the search
                    ' for the largest pivot element
                    dum = VV(i) * Abs(sum)
                    If dum >= aamax Then
                        imax = i
                        ' this line replaces imax = j; the text states that
                        ' this line should be j=i !! really; this is wrong!
                        aamax = dum
                    End If
                Next i
                ' Do we need to interchange rows?
                ' Yes, we may need to do this depending on what the
                ' result of the pivoting search turned up.
                If j <> imax Then
                    ' Yes, the text does not really show proper code for
                    ' this section.
                    ' rows are different... swap them
                    ' the simplest way to proceed is to just swap the
                    ' columns of Crout’s matrix that correspond
                    ' to the j and imax rows
                    For K = 0 To n - 1
                        dum = A(imax, K)
                        A(imax, K) = A(j, K)
                        A(j, K) = dum
                    Next K
                    D = -D
                    VV(imax) = VV(j)

                End If
                ' Otherwise rows are the same (i.e., no swap)
                INDX(j) = imax
                If j <> n - 1 Then
                    ' the j and imax columns are swapped.

                    If A(j, j) = 0 Then
                        ' A zero pivot is replaced by TINY, so a singular system gives very large
                        ' values instead of raising an error.
                        A(j, j) = TINY
                    End If
                    ' Now divide by the pivot element
                    dum = 1 / (A(j, j))
                    ' loop over Ukj where k=j+1,…,n
                    ' Ukj = Akj/Ajj where Ajj is the pivot element
                    For i = j + 1 To n - 1
                        A(i, j) = A(i, j) * dum
                    Next i
                End If
            Next j
            ' if 0 value on the diagonal exists then
            ' divide by 0 error, so set it to TINY
            If A(n - 1, n - 1) = 0 Then
                A(n - 1, n - 1) = TINY
            End If
        End Sub
        'end LUDCMP
        '***********************************************************
        Public Shared Sub LUBKSB(ByRef A As Double(,), ByVal n As Integer, ByRef INDX() As Integer, ByRef B() As Double)
            Dim j, ip, ii, i As Integer
            Dim sum As Double
            ii = -1
            For i = 0 To n - 1
                ' The row swaps are undone in order while forward substituting. ii skips the
                ' leading zero entries of B.
                ip = INDX(i)
                sum = B(ip)
                ' set the pivot to the new “B” vector value
                B(ip) = B(i)
                If ii <> -1 Then
                    '    The a matrix elements are the L matrix elements
                    '   Aij where i>j
                    For j = ii To i - 1
                        sum = sum - A(i, j) * B(j)
                    Next j
                Else
                    'the index of the first nonzero B element
                    If sum <> 0 Then
                        ii = i
                    End If
                    ' leave B(i)=sum
                End If
                ' just replace the ith element of the B vector with
                ' this
                ' new value

                B(i) = sum
            Next i

            For i = n - 1 To 0 Step -1
                sum = B(i)

                For j = i + 1 To n - 1
                    ' these are the A matrix U elements where j>i
                    ' So, generally for U matrix where all diagonal
                    ' elements of U are 1 , i.e., Uii=1
                    ' first term, i.e., i=i, is B(n-1)/1.
                    ' Then (i=1), B(n-2)=(B(n-2)-A(n-2,n-1)*X(n-1))
                    ' (i=2) B(n-3)=(B(n-3)-A(n-3, n-2)X(n-2)
                    ' -A(n-3, n-1)X(n-1))/1
                    ' and
                    ' so on..
                    sum = sum - A(i, j) * B(j)
                Next j
                ' The division uses the diagonal kept in A(i, i). B holds the solution on return.
                B(i) = sum / (A(i, i))


            Next i


        End Sub
    End Class
End Namespace
