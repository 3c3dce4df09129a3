' Finds the water-saturated gas composition at temperature T and pressure P for a dry feed z. It
' also finds the aqueous composition in equilibrium with that gas. An IAPWS95 saturation pressure
' seeds the water K-value. Each pass bisects for the water mole fraction of the gas, then asks the
' EOS for fugacities of both phases. The K-values are rescaled by the fugacity ratio until the
' fugacities match. The caller's z array is changed in place.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.partialderivatives
Imports edu.obrelia.zalbemex.multicorp.thermo.utils
Imports edu.obrelia.zalbemex.multicorp.thermo.utils.mathematics.optimization

Namespace calcs
    Public Module Saturation

        ''' <summary>
        ''' Returns yw, the aqueous-phase composition, and ywf, which holds the gas composition ywn
        ''' rather than a single water fraction.
        ''' </summary>
        Public Function calcWaterSaturation(T As Double, P As Double, species() As VolatileSpecies, ByVal z() As Double, eos As IFlashEOS) As (yw As Double(), ywf As Double())
            Dim numOfSpecies As Integer = species.Length
            Dim indWater As Integer = -1
            For i As Integer = 0 To numOfSpecies - 1
                If species(i).Name = ThermoNameList.CHEM_WATER Then
                    indWater = i
                End If
            Next
            If (indWater < 0) Then
                Throw New ArgumentException("The input phase should include water as a species.")
            Else
                ' Zeroing water turns z into a dry-basis feed, so water in the gas comes only from
                ' ywf.
                If z(indWater) > 0 Then
                    z(indWater) = 0
                    Utils.Normalize(z)
                End If
            End If

            ''Define initial guess for K-values
            Dim _kf(0 To numOfSpecies - 1) As Double
            Dim debug As IAPWS95 = New IAPWS95
            Dim satProps = debug.calcSaturationProperties(T)
            Dim Pw_0 As Double = satProps.SaturationPressure

            ' For example, Pw_0/P = 0.05 gives ywf = 0.05 and Krf = 0.05/0.99 ≈ 0.0505. Every
            ' other species gets K = 1/(1 − 0.99) = 100, so it starts almost entirely in the gas.
            Dim ywf = Pw_0 / P
            Dim yrf = 0.99
            Dim Krf = ywf / yrf
            For i As Integer = 0 To numOfSpecies - 1
                If i = indWater Then
                    _kf(i) = Krf
                Else
                    _kf(i) = 1 / (1 - yrf)
                End If
            Next
            Dim yw(0 To numOfSpecies - 1) As Double
            Dim ywn(0 To numOfSpecies - 1) As Double

            Dim innerLoop As Integer = 0
            Do
                innerLoop += 1
                ' Outer successive-substitution loop, capped at 500 passes.
                If innerLoop > 500 Then Throw New Exception("Excessive Iteration in solving the water saturation point.")
                Dim F As Func(Of Double, Double)
                ' F(ywf) = 1 − Σ ywi/Ki, where the gas is the dry feed scaled by (1 − ywf) with
                ' water set to ywf. The root makes the implied aqueous fractions sum to one.
                F = Function(yw_f As Double) As Double
                        Dim ywi As Double() = (From zi In z Select zi * (1 - yw_f)).ToArray
                        ywi(indWater) = yw_f
                        Dim ds As Double = 1.0
                        For i As Integer = 0 To numOfSpecies - 1
                            ds -= ywi(i) / _kf(i)
                        Next
                        Return ds
                    End Function
                ' Bisection needs a sign change over [0, 1]. Here F(0) = 1 − Σ zi/Ki and F(1) = 1
                ' − 1/Kw.
                If F(0) * F(1) >= 0 Then Throw New Exception("No solution can be found by the inner solver.")
                ' The bisection uses a tolerance of 1e-8 and at most 100 iterations.
                ywf = BisectionMethod.Solve(F, 0, 1, 0.00000001, 100)
                For i As Integer = 0 To numOfSpecies - 1
                    If (i <> indWater) Then
                        ywn(i) = z(i) * (1 - ywf)
                    Else
                        ywn(i) = ywf
                    End If
                    yw(i) = ywn(i) / _kf(i)
                Next
                ywn(indWater) = ywf
                Dim sumYw = yw.Sum
                ' Aqueous fractions are renormalized only when their sum drifts more than 0.001
                ' from one.
                If (sumYw < 0.999 OrElse sumYw > 1.001) Then
                    For i As Integer = 0 To numOfSpecies - 1
                        yw(i) /= sumYw
                    Next
                End If
                Dim lnPhi_wn As Double() = eos.calcLnFugacityCoefficients(T, P, species, ywn, AbstractPhase.PhaseTypes.Gas, Double.NaN, False)
                Dim lnPhi_w As Double() = eos.calcLnFugacityCoefficients(T, P, species, yw, AbstractPhase.PhaseTypes.Aqueous, Double.NaN, False)
                Dim fwaq(0 To numOfSpecies - 1) As Double
                Dim fwv(0 To numOfSpecies - 1) As Double
                Dim delta_f(0 To numOfSpecies - 1) As Double
                For i As Integer = 0 To numOfSpecies - 1
                    fwaq(i) = Math.Exp(lnPhi_w(i)) * yw(i) * P
                    fwv(i) = Math.Exp(lnPhi_wn(i)) * ywn(i) * P
                    delta_f(i) = Math.Abs(fwaq(i) - fwv(i))
                Next
                ' Converged once every species' fugacity difference is below 1e-8, in the units of
                ' P.
                If (delta_f.Max < 0.00000001) Then
                    Exit Do
                Else
                    For i As Integer = 0 To numOfSpecies - 1
                        ' Each K is multiplied by fugacity_aq/fugacity_gas. Species with zero gas
                        ' fugacity keep their K, which avoids dividing by zero.
                        If fwv(i) <> 0 Then _kf(i) *= fwaq(i) / fwv(i)
                    Next
                End If
            Loop
            Dim result As (yw As Double(), ywf As Double()) = Nothing
            result.yw = yw
            result.ywf = ywn
            Return result
        End Function
    End Module
End Namespace
