' Implements an ideal aqueous model in which every activity coefficient is 1. A solute's ln
' activity is its ln molality, the solvent's is 0, and the excess volume is 0. getInstance lazily
' creates one shared instance and returns it.
Namespace electrolyte
Public Class IdealActCoeff
    Inherits AbstractActCoeffModel
    Private Shared _instance As IdealActCoeff
    ''' <summary>
    ''' Creates the instance on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function getInstance() As IdealActCoeff
        If _instance Is Nothing Then
            _instance = New IdealActCoeff
        End If
        Return _instance
    End Function

    Public Overrides ReadOnly Property ModelType As ModelTypes = ModelTypes.Asymmetric
    Public Overrides ReadOnly Property Name As String = "Ideal Aq Model"

    ''' <summary>
    ''' Throws ArgumentException for a non-aqueous phase. The solvent is always in the result with
    ''' ln activity 0 and a zero derivative for every chemical in spec, even when spec omits it. A
    ''' chemical repeated in spec makes Dictionary.Add throw.
    ''' </summary>
    Public Overrides Function calcLnActivityAndDerivative(T As Double, P As Double, phase As thermo.phase.AbstractPhase, spec As IEnumerable(Of thermo.chems.Chemical)) As Tuple(Of Generic.Dictionary(Of thermo.chems.Chemical, Double), Generic.Dictionary(Of thermo.chems.Chemical, Generic.Dictionary(Of thermo.chems.Chemical, Double)))
        Dim aqPhase As thermo.phase.AqueousPhase = TryCast(phase, thermo.phase.AqueousPhase)
        If aqPhase Is Nothing Then Throw New ArgumentException("Phase is not aqueous.")
        Dim solvent As thermo.chems.VolatileSpecies = aqPhase.Solvent

        Dim molSolvent As Double = aqPhase.SpeciesFlowRates(solvent) * solvent.MW / 1000
        Dim nSolvent As Double = aqPhase.SpeciesFlowRates(solvent)
        Dim lnActCoeffDict As New Generic.Dictionary(Of chems.Chemical, Double)
        lnActCoeffDict.Add(solvent, 0)
        Dim lnActCoeffDer As New Generic.Dictionary(Of chems.Chemical, Generic.Dictionary(Of chems.Chemical, Double))
        lnActCoeffDer.Add(solvent, New Generic.Dictionary(Of chems.Chemical, Double))
        For Each chem As thermo.chems.Chemical In spec
            lnActCoeffDer(solvent).Add(chem, 0)
        Next

        Dim nSp As Integer = spec.Count
        Dim iSp As Integer = 0
        For Each chem As thermo.chems.Chemical In spec
            If chem.Equals(solvent) Then
                Continue For
            End If
            Dim nChem As Double = phase.SpeciesFlowRates(chem)
            ' For example, 0.1 mol in 55.51 mol of solvent with MW 18.015 (1.0 kg) gives ln 0.1 ≈
            ' -2.303. A zero amount gives negative infinity instead of an exception.
            Dim lnaChem As Double = Math.Log(nChem / molSolvent)
            lnActCoeffDict.Add(chem, lnaChem)
            lnActCoeffDer.Add(chem, New Generic.Dictionary(Of chems.Chemical, Double))
            Dim der As Double = 0
            Dim iChem As Integer = 0
            ' These are derivatives of ln(n_i/(n_w·MW/1000)): 1/n_i for the species itself, -1/n_w
            ' for the solvent, and 0 otherwise. In the example above they are 10 and about -0.018.
            ' The AqueousSpecies test comes first, so the solvent branch applies only when the
            ' solvent is not an AqueousSpecies.
            For Each chem2 As thermo.chems.Chemical In spec
                If TypeOf chem2 Is thermo.chems.AqueousSpecies Then
                    If chem2.Equals(chem) Then
                        der = 1 / nChem
                    Else
                        der = 0
                    End If
                ElseIf chem2.Equals(solvent) Then
                    der = -1 / nSolvent
                ElseIf chem2.Equals(chem) Then
                    der = 1 / nChem
                Else
                    der = 0
                End If
                lnActCoeffDer(chem).Add(chem2, der)
                iChem = iChem + 1
            Next
            iSp = iSp + 1
        Next
        Return New Tuple(Of Generic.Dictionary(Of chems.Chemical, Double), Generic.Dictionary(Of chems.Chemical, Generic.Dictionary(Of chems.Chemical, Double)))(lnActCoeffDict, lnActCoeffDer)
    End Function

    ''' <summary>
    ''' Returns 1 for every species in the phase, solvent included, as the ideal model assumes.
    ''' </summary>
    Public Overrides Function calcActivityAndOsmoticCoefficients(T As Double, P As Double, phase As thermo.phase.AqueousPhase) As Generic.Dictionary(Of chems.Chemical, Double)
        Dim tmpDict As New Generic.Dictionary(Of chems.Chemical, Double)
        For Each chem As thermo.chems.Chemical In phase.Species
            tmpDict.Add(chem, 1)
        Next
        Return tmpDict
    End Function

    ''' <summary>
    ''' Returns the same all-ones result as calcActivityAndOsmoticCoefficients.
    ''' </summary>
    Public Overrides Function calcActivityCoeffsAndSolventActivity(T As Double, P As Double, phase As thermo.phase.AqueousPhase) As Generic.Dictionary(Of chems.Chemical, Double)
        Dim tmpDict As New Generic.Dictionary(Of chems.Chemical, Double)
        For Each chem As thermo.chems.Chemical In phase.Species
            tmpDict.Add(chem, 1)
        Next
        Return tmpDict
    End Function

    Public Overrides Function calcExcessVolume(T As Double, P As Double, phase As thermo.phase.AqueousPhase) As Double
        Return 0.0
    End Function
End Class
End Namespace
