' Represents a solid phase whose species are minerals looked up by name. The named-species
' constructor runs the parameterless one first so that the phase type is Solid before any species
' or moles are stored. Activities follow ideal mixing on mole fractions taken from the stored
' species flow rates. Viscosity is reported as infinite whatever T and P are.
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.utils

Namespace phase
    Public Class SolidPhase
        Inherits AbstractPhase

#Region "Constructors"
        Public Sub New()
            MyBase.New()
            PhaseType = PhaseTypes.Solid
        End Sub

        ''' <param name="specMoles">This is expected to be in units of moles</param>
        Public Sub New(specNames As IEnumerable(Of String), Optional specMoles As IEnumerable(Of Double) = Nothing)
            Me.New()
            ' When no amounts are given, each named species starts at zero moles.
            If specMoles Is Nothing Then
                specMoles = utils.Utils.Zeros(specNames.Count)
            End If
            ' This length check runs before any species is added, so a mismatch leaves the phase
            ' empty.
            If specNames.Count <> specMoles.Count Then
                Throw New ArgumentException("Lengths of specNames and specMoles do not match.")
            End If

            Dim i = 0
            For Each specName In specNames
                ' A name that is not a known mineral is skipped without error, but i still
                ' advances, so each amount stays paired with the name at the same position.
                Dim spec = SinglePhaseMineral.getMineralByName(specName)
                If spec IsNot Nothing Then
                    ' The cast selects the Chemical overload of addSpecies.
                    addSpecies(CType(spec, Chemical))
                    Me.setSpeciesFlowRate(spec, specMoles(i))
                End If
                i += 1
            Next
        End Sub
#End Region

#Region "Properties and Methods"
        Public ReadOnly Property isPurePhase As Boolean
            Get
                ' Only exactly one species counts as pure; an empty phase is not pure.
                If Me.Species.Count = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' True when this phase holds a species of that name.
        ''' </summary>
        Public Function isThisSpecies(speciesName As String) As Boolean
            Return Species.Any(Function(spec) spec.Name = speciesName)
        End Function
#End Region

#Region "Functions"
        Public Overrides Function calcStandardStateGibbsEnergy(T As Double, P As Double) As Dictionary(Of Chemical, Double)
            Throw New NotImplementedException
        End Function

        Public Overrides Function calcDensity(T As Double, P As Double) As Double
            Throw New NotImplementedException
        End Function

        Public Overrides Function calcViscosity(T As Double, P As Double) As Double
            Return Double.PositiveInfinity
        End Function

        Public Overrides Function calcLnActivityAndDerivative(T As Double, P As Double, spec As IEnumerable(Of Chemical)) As Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double)))
            Dim activTerm As New Dictionary(Of Chemical, Double)
            Dim partialActivTerm As New Dictionary(Of Chemical, Dictionary(Of Chemical, Double))
            Dim totalPhaseMoles = MolarFlowRate
            For Each specN In spec
                ' Looking up a species that is not in this phase throws from the dictionary
                ' indexer.
                Dim molesi = SpeciesFlowRates(specN)
                Dim molesother = totalPhaseMoles - molesi
                Dim xi = molesi / totalPhaseMoles
                ' ln a = ln x, with x = n_i / N; for 2 moles out of 5, x is 0.4 and ln x is about
                ' −0.916. When n_i is zero, the logarithm is negative infinity.
                Dim lnActiv As Double = Math.Log(xi)
                ' This equals 1/n_i − 1/N, the derivative of ln x with respect to the species' own
                ' moles; for 2 of 5 moles it is 3/(2·5) = 0.3. Only the diagonal entry is filled.
                Dim dlnactivdxi = molesother / (molesi * (molesi + molesother))

                activTerm.Add(specN, lnActiv)
                partialActivTerm.Add(specN, New Dictionary(Of Chemical, Double) From {{specN, dlnactivdxi}})
            Next
            Return New Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double)))(activTerm, partialActivTerm)
        End Function

        Public Overrides Function calcVolatileSpeciesFugacity(T As Double, P As Double, molefracs As IEnumerable(Of Double)) As Dictionary(Of VolatileSpecies, Double)
            Return Nothing
        End Function

#End Region
    End Class
End Namespace
