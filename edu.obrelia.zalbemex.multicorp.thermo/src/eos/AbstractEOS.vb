' Base class for equations of state over volatile phases. At a given temperature and pressure, a
' subclass must supply fugacities and fugacity coefficients per volatile species, log activities
' with their derivatives, compressibility factors, phase-state classification, pure-component
' fugacity coefficients and single-species Gibbs energy. The base class holds no state. It
' provides one shared helper that turns a mole dictionary covering any chemicals into mole
' fractions over the volatile species only, for use by subclasses.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase

Namespace eos
    Public MustInherit Class AbstractEOS

        ''' <summary>
        ''' Both fugacity methods return one entry per volatile species of the given phase, keyed by
        ''' the species object.
        ''' </summary>
        Public MustOverride Function calcFugacityCoefficient(T As Double, P As Double, phase As VolatilePhase) As Dictionary(Of chems.VolatileSpecies, Double)
        Public MustOverride Function calcFugacity(T As Double, P As Double, phase As VolatilePhase) As Dictionary(Of chems.VolatileSpecies, Double)

        ''' <summary>
        ''' Item1 holds the natural log of activity for each requested chemical. Item2 nests a
        ''' second dictionary under each chemical, keyed by chemical, so each derivative is
        ''' addressed by a pair of chemicals.
        ''' </summary>
        Public MustOverride Function calcLnActivityAndDerivative(
                T As Double,
                P As Double,
                phase As phase.VolatilePhase,
                spec As IEnumerable(Of chems.Chemical)) As Tuple(Of Dictionary(Of chems.Chemical, Double), Dictionary(Of chems.Chemical, Dictionary(Of chems.Chemical, Double)))

        ''' <summary>
        ''' Returns the pure component fugacity coefficient of a species.
        ''' </summary>
        ''' <param name="T">[K]</param>
        ''' <param name="P">[Pa]</param>
        ''' <param name="spec">species</param>
        ''' <param name="pType">phase type</param>
        MustOverride Function getPureComponentFugacityCoeff(T As Double, P As Double, spec As chems.VolatileSpecies, pType As phase.AbstractPhase.PhaseTypes) As Double

        ''' <summary>
        ''' Returns a list rather than a single value, so an implementation can report more than one
        ''' compressibility factor.
        ''' </summary>
        MustOverride Function calcCompressibilityFactor(T As Double, P As Double, phase As phase.VolatilePhase) As List(Of Double)

        ''' <param name="T">[K] temperature of system</param>
        ''' <param name="P">[Pa] Pressure of system</param>
        ''' <param name="phase">a phase</param>
        ''' <param name="species">array of species from which user wants phase state</param>
        ''' <param name="x">array of mole fractions for the system from which phase state is needed</param>
        MustOverride Function getPhaseState(
                                                T As Double, P As Double,
                                                Optional phase As AbstractPhase = Nothing,
                                                Optional species As chems.VolatileSpecies() = Nothing,
                                                Optional x As Double() = Nothing
                                                ) _
                                                As Tuple(Of AbstractPhase.PhaseTypes, Double)

        ''' <summary>
        ''' Gives the Gibbs energy of one volatile species on its own, with no mixture phase
        ''' involved.
        ''' </summary>
        MustOverride Function calcGibbsEnergySingleChem(T As Double, P As Double, spec As VolatileSpecies) As Double

        ''' <summary>
        ''' Provide an EOS Model in the multicorp thermo package
        ''' </summary>
        Sub New()

        End Sub

        ''' <summary>
        ''' Keeps only the entries whose key is a VolatileSpecies and divides each by their combined
        ''' moles. Example: {water vapour 2, CO2 1, a non-volatile salt 5} gives water 2/3 and CO2
        ''' 1/3, and the salt is ignored. Empty input returns an empty dictionary. If the volatile
        ''' moles sum to zero, the Double division yields NaN or infinity instead of throwing.
        ''' </summary>
        Protected Function calcVolatileSpeciesMoleFractions(moleDict As Dictionary(Of Chemical, Double)) As Dictionary(Of VolatileSpecies, Double)
            Dim volDict As New Dictionary(Of VolatileSpecies, Double)
            Dim volSpecs = From kvp In moleDict
                           Where TypeOf kvp.Key Is VolatileSpecies
                           Select kvp
            ' The Where clause has already limited keys to VolatileSpecies, so the key conversion
            ' cannot fail. Because the keys come from an existing dictionary, they cannot collide.
            Dim volatileSpeciesMoles As Dictionary(Of VolatileSpecies, Double) = volSpecs.ToDictionary(Of VolatileSpecies, Double)(Function(kvp)
                                                                                                                                        Return kvp.Key
                                                                                                                                    End Function,
                                                                                                                                    Function(kvp)
                                                                                                                                        Return kvp.Value
                                                                                                                                    End Function)
            ' The sum covers volatile moles only, so non-volatile amounts do not dilute the
            ' fractions.
            Dim sumVolMoles As Double = volatileSpeciesMoles.Values.Sum
            For Each kvp In volatileSpeciesMoles
                volDict.Add(kvp.Key, kvp.Value / sumVolMoles)
            Next
            Return volDict
        End Function
    End Class

End Namespace
