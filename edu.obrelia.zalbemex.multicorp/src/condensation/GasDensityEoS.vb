Imports edu.obrelia.zalbemex.multicorp.basemodel

Namespace condensation
    ''' <summary>
    ''' Gas density from the Peng-Robinson equation of state, for the components of the flow
    ''' model's flash (CO2, N2, H2S, H2O, CH4 to C8H18, MEG).
    ''' </summary>
    <Serializable()>
    Public Class GasDensityEoS

        ''' <summary>
        ''' Density in kg/m³ of a gas of the given mole fractions at temperature T (K) and pressure
        ''' P (bar): ρ = P·M/(Z·R·T).
        ''' </summary>
        Public Function CalcGasDensity(ByVal T As Double, ByVal P As Double, ByVal moleFraction As Double()) As Double
            Dim n As Integer = flashCalculation.MW.Length
            Dim y(n - 1) As Double
            Dim sum As Double = 0
            For i As Integer = 0 To Math.Min(n, moleFraction.Length) - 1
                y(i) = Math.Max(moleFraction(i), 0)
                sum += y(i)
            Next
            If sum <= 0 Then Return Double.NaN
            Dim mw As Double = 0
            For i As Integer = 0 To n - 1
                y(i) /= sum
                mw += y(i) * flashCalculation.MW(i)
            Next
            Dim z As Double = flashCalculation.compressibility(T, P, y, True)
            ' bar·g/mol / (cm³·bar/(mol·K)·K) gives g/cm³; × 1000 gives kg/m³.
            Return P * mw / (z * flashCalculation.R * T) * 1000
        End Function

    End Class
End Namespace
