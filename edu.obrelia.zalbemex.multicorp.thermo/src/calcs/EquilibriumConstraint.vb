Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.utils
Imports MathNet.Numerics.LinearAlgebra

Namespace calcs
Public Class EquilibriumConstraint
    Public Enum ConstraintType
        AtomBalance
        Known_pH
        KnownActivity
        KnownAlkalinity
        Electroneutrality
        KnownMoles
    End Enum

    ''' <summary>
    ''' Constrain a species in the multiple-controlling species system
    ''' with equilibrium quantity setup.
    ''' </summary>
    ''' <param name="type">The type of constraints.</param>
    ''' <param name="value">The constant value for this constraint; e.g. pH = type.KnownPH and value = 7</param>
    ''' <param name="species">The particular species for KnownActivity constraint. e.g. Ca+2</param>
    ''' <param name="element">The element specific to the atom balance constraint.</param>
    Public Sub New(type As ConstraintType, Optional value As Double = 0.0, Optional species As Chemical = Nothing, Optional element As Element = Nothing)
        Me.Type = type
        Me.ConstantValue = value
        Me.Species = species
        Me.Element = element
    End Sub
    ''' <summary>
    ''' Residual is ln(current) - ln(target), zero when the activity meets the target. A NaN goal
    ''' falls back to ConstantValue. Example: current 2e-3 against target 1e-3 gives ln 2 ≈ 0.693. A
    ''' zero or negative activity or target gives -Infinity or NaN.
    ''' </summary>
    Public Function ConstActivityCalc_Method(currentActivity As Double, Optional goal As Double = Double.NaN) As Double
        If Double.IsNaN(goal) Then
            Return Math.Log(currentActivity) - Math.Log(ConstantValue)
        Else
            Return Math.Log(currentActivity) - Math.Log(goal)
        End If
    End Function
    Public Overrides Function tostring() As String
        Dim output As String = Type.ToString
        If Type = ConstraintType.AtomBalance Then
            ' AtomBalance constraints must have Element set, or this line throws on Nothing.
            output = output + ": " + Element.Symbol
        End If
        Return output
    End Function
    Public Property Type As ConstraintType
    Public Property ConstantValue As Double
    Public Property Species As Chemical
    ''' <summary>
    ''' The constructor never sets either function, so both stay Nothing until assigned.
    ''' </summary>
    Public Property ResidualCalculationMethod As Func(Of Double)
    Public Property ResidualCalcDeriv As Func(Of Vector(Of Double), Vector(Of Double))
    Public Property Element As Element
End Class
End Namespace
