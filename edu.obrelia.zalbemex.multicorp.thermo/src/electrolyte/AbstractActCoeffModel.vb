' Defines the base class for activity-coefficient models of an aqueous phase. Each subclass
' supplies its name, its type and the ln-activity, coefficient and excess-volume calculations. pH
' is computed here from whichever ln-activity calculation the subclass provides. calc_pH reads
' only the first dictionary returned by calcLnActivityAndDerivative, so overriding that method
' also changes the pH result.
Namespace electrolyte
Public MustInherit Class AbstractActCoeffModel
    Public Enum ModelTypes
        Symmetric = 0
        Asymmetric = 1
    End Enum
    Public MustOverride ReadOnly Property ModelType As ModelTypes
    Public MustOverride ReadOnly Property Name As String
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Delegates to Name, so whatever the subclass's Name getter does, including throwing, also
    ''' happens here.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Name
    End Function
    Public MustOverride Function calcLnActivityAndDerivative(T As Double, P As Double, phase As edu.obrelia.zalbemex.multicorp.thermo.phase.AbstractPhase, spec As IEnumerable(Of edu.obrelia.zalbemex.multicorp.thermo.chems.Chemical)) As Tuple(Of Generic.Dictionary(Of edu.obrelia.zalbemex.multicorp.thermo.chems.Chemical, Double), Generic.Dictionary(Of edu.obrelia.zalbemex.multicorp.thermo.chems.Chemical, Generic.Dictionary(Of edu.obrelia.zalbemex.multicorp.thermo.chems.Chemical, Double)))
    Public MustOverride Function calcActivityAndOsmoticCoefficients(T As Double, P As Double, phase As edu.obrelia.zalbemex.multicorp.thermo.phase.AqueousPhase) As Generic.Dictionary(Of edu.obrelia.zalbemex.multicorp.thermo.chems.Chemical, Double)
    Public MustOverride Function calcActivityCoeffsAndSolventActivity(T As Double, P As Double, phase As edu.obrelia.zalbemex.multicorp.thermo.phase.AqueousPhase) As Generic.Dictionary(Of edu.obrelia.zalbemex.multicorp.thermo.chems.Chemical, Double)
    Public MustOverride Function calcExcessVolume(T As Double, P As Double, phase As edu.obrelia.zalbemex.multicorp.thermo.phase.AqueousPhase) As Double
    ''' <summary>
    ''' Computes pH as the negative base-10 logarithm of the hydrogen ion's activity, obtained by
    ''' exponentiating the ln values the subclass returns for every species in the phase. A phase
    ''' without a hydrogen ion species, or with a zero or negative hydrogen flow, returns NaN.
    ''' </summary>
    Public Overridable Function calc_pH(T As Double, P As Double, phase As edu.obrelia.zalbemex.multicorp.thermo.phase.AqueousPhase) As Double
        Dim Hydrogen As edu.obrelia.zalbemex.multicorp.thermo.chems.Chemical
        Hydrogen = phase.getSpeciesByName(ThermoNameList.CHEM_HYDROGEN_ION)

        If Not IsNothing(Hydrogen) Then
            If phase.SpeciesFlowRates(Hydrogen) > 0 Then
                Dim specLnActCoeffs As New Generic.Dictionary(Of edu.obrelia.zalbemex.multicorp.thermo.chems.Chemical, Double)
                For Each kvp As Generic.KeyValuePair(Of edu.obrelia.zalbemex.multicorp.thermo.chems.Chemical, Double) In calcLnActivityAndDerivative(T, P, phase, phase.Species).Item1
                    ' Despite the dictionary's name, each stored value is exp of the ln value; for
                    ' example, -16.118 becomes about 1.0E-7, which gives pH 7.
                    specLnActCoeffs.Add(kvp.Key, Math.Exp(kvp.Value))
                Next
                Return -Math.Log10(specLnActCoeffs(Hydrogen))
            End If
        Else
            Return Double.NaN
        End If
        Return Double.NaN
    End Function
End Class
End Namespace
