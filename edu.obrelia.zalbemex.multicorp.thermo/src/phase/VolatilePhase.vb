' Represents a fluid phase made only of volatile species, with mixture properties taken from a
' replaceable equation of state that defaults to Peng-Robinson. Each constructor registers species
' through the addSpecies override, which rejects anything that is not a VolatileSpecies, and then
' sets per-species moles through setSpeciesFlowRate. Density, fugacity, activity and report values
' all call EOS with this phase as the mixture. The compressibility root is chosen by PhaseType, so
' the type must be set before density is computed. Report items read T and P from the attached
' fluid.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.eos

Namespace phase
    <Serializable>
    Public Class VolatilePhase
        Inherits AbstractPhase

#Region "Constructors"
        Public Sub New(moleDict As Dictionary(Of VolatileSpecies, Double), Optional pTypes As PhaseTypes = PhaseTypes.NotSpecified)
            ' Each species is added before its moles are set, because setSpeciesFlowRate works on
            ' species already in the phase.
            For Each kvPair As KeyValuePair(Of VolatileSpecies, Double) In moleDict
                Dim chem As VolatileSpecies = kvPair.Key
                addSpecies(chem)
                Me.setSpeciesFlowRate(kvPair.Key, kvPair.Value)
            Next

            PhaseType = pTypes
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(chemNames As IEnumerable(Of String), ptype As PhaseTypes)
            For Each chemName In chemNames
                ' Species are looked up by name only; their moles are set by the overloads that
                ' chain to this one.
                Dim chem As VolatileSpecies = VolatileSpecies.getVolatileSpecByName(chemName)
                addSpecies(chem)
            Next
            PhaseType = ptype
        End Sub

        Public Sub New(chemNames As IEnumerable(Of String), moles As IEnumerable(Of Double), ptype As PhaseTypes)
            Me.New(chemNames, ptype)
            Dim i = 0
            For Each chemname In chemNames
                ' Moles are matched to names by position, so moles must be at least as long as
                ' chemNames.
                setSpeciesFlowRate(getSpeciesByName(chemname), moles(i))
                i = i + 1
            Next
        End Sub

        Public Sub New(specDict As Dictionary(Of String, Double), ptype As PhaseTypes)
            Me.New(specDict.Keys, ptype)
            For Each kvPair In specDict
                setSpeciesFlowRate(getSpeciesByName(kvPair.Key), kvPair.Value)
            Next
        End Sub

        Public Sub New(chems As VolatileSpecies(), moles As Double(), Optional pType As PhaseTypes = PhaseTypes.NotSpecified)
            ' The lengths are checked first. A repeated species then makes Dictionary.Add throw
            ' before any species reaches the phase.
            If chems.Count <> moles.Count Then Throw New ArgumentException("Chems and moles length must match.")
            Dim specDict As New Dictionary(Of VolatileSpecies, Double)
            For i = 0 To chems.Count - 1
                specDict.Add(chems(i), moles(i))
            Next
            For Each kvpair In specDict
                Dim chem = kvpair.Key
                addSpecies(chem)
                setSpeciesFlowRate(kvpair.Key, kvpair.Value)
            Next
            PhaseType = pType
        End Sub

        Public Overloads Sub addSpecies(ByRef spec As VolatileSpecies)
            MyBase.addSpecies(CType(spec, Chemical))
        End Sub
        Public Overrides Sub addSpecies(ByRef spec As Chemical)
            ' Guards both overloads, since the VolatileSpecies overload casts and lands here.
            If TypeOf spec IsNot VolatileSpecies Then
                Throw New ArgumentException($"Species of type {spec.GetType.Name} cannot be added to VolatilePhases")
            Else
                MyBase.addSpecies(spec)
            End If
        End Sub
#End Region

#Region "Properties and Methods"
        Public ReadOnly Property Tc As Double
            Get
                Dim mixC As Double
                For Each vspec In VolatileSpeciesMoleFractions.Keys
                    ' Mole-fraction weighted average; for two species at 0.5 each with Tc 190 and
                    ' 305, the mixture Tc is 247.5.
                    mixC = mixC + vspec.Tc * VolatileSpeciesMoleFractions(vspec)
                Next
                Return mixC
            End Get
        End Property

        Public ReadOnly Property Pc As Double
            Get
                Dim mixC As Double
                For Each vspec In VolatileSpeciesMoleFractions.Keys
                    ' Same weighting as Tc, applied to the species critical pressures.
                    mixC = mixC + vspec.Pc * VolatileSpeciesMoleFractions(vspec)
                Next
                Return mixC
            End Get
        End Property

        Public Property EOS As AbstractEOS = New PengRobinsonEOS

        Public Function calcCompressibilityFactor(T As Double, P As Double) As Double
            ' The EOS returns the real compressibility roots; gas takes the largest (vapour-like)
            ' root and every other phase type takes the smallest (liquid-like) one.
            Dim zs = EOS.calcCompressibilityFactor(T, P, Me)
            If Me.PhaseType = PhaseTypes.Gas Then
                Return zs.Max
            Else
                Return zs.Min
            End If
        End Function

        Public Overrides Function calcDensity(T As Double, P As Double) As Double
            Dim z As Double = calcCompressibilityFactor(T, P)

            Dim sum As Double = 0
            ' Only cubic equations carry a per-species volume shift; for any other EOS the sum
            ' stays zero and z is used as it is.
            Dim eos0 As CubicEOS = TryCast(EOS, CubicEOS)
            If eos0 IsNot Nothing Then
                For Each kv In Me.VolatileSpeciesMoleFractions
                    Dim ci = eos0.calc_c(kv.Key, T)
                    Dim x As Double = kv.Value
                    sum = sum + ci * x
                Next
            End If

            ' Subtracting Σ x_i·c_i·P/(RT) from z amounts to V = zRT/P − Σ x_i·c_i, with R =
            ' 0.0831446… L·bar/(mol·K).
            z = z - sum * P / (0.0831446261815324 * T)
            Dim V As Double = z * 0.0831446261815324 * T / P
            ' Density is the molecular weight divided by the shifted molar volume.
            Dim rho As Double = 1 / V * MW

            Return rho
        End Function

        Public Overrides Function calcViscosity(T As Double, P As Double) As Double
            Dim pc_visc As Double
            Try
                ' Any exception from the Pedersen correlation falls back to LBC; both results are
                ' divided by 1000.
                pc_visc = TransportProperties.Pedersen_Viscosity(Me, T, P) / 1000.0
            Catch ex As Exception
                pc_visc = TransportProperties.LBC_viscosity(Me, T, P) / 1000.0
            End Try
            Return pc_visc
        End Function

        Public Function getMoleFractionByChemName(chemName As String) As Double
            Try
                For Each chem In Me.Species
                    ' Matches either the internal name or the display name, and the first match
                    ' wins. An unknown name or any exception gives 0.
                    If chem.Name = chemName Or chem.DisplayName = chemName Then
                        Return MoleFractions(chem)
                    End If
                Next
                Return 0
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Function getMixtureComp(chem As Chemical) As Double
            For Each kv In MoleFractions
                ' Matches by equality or by name, so an equal-named Chemical from another phase
                ' still finds its fraction.
                If kv.Key.Equals(chem) Or kv.Key.Name = chem.Name Then
                    Return kv.Value
                End If
            Next
            Return 0
        End Function

        Public Function getDensity(T As Double, P As Double) As Double
            Select Case Me.PhaseType
                Case PhaseTypes.NotSpecified
                    ' Density needs a known phase type; Gas, FreeGas and Oil are handed to
                    ' TransportProperties.
                    Throw New Exception("Phase type needs specified to get density.")
                Case PhaseTypes.Gas, PhaseTypes.FreeGas, PhaseTypes.Oil
                    Return TransportProperties.getDensity(T, P, Me)
            End Select
        End Function

        Public Overrides Function isValid() As Boolean
            Dim valid = MyBase.isValid()
            Dim validTypes As PhaseTypes() = {PhaseTypes.Gas, PhaseTypes.Oil}
            ' Beyond the base checks, only Gas and Oil count as valid here.
            If Not validTypes.Contains(PhaseType) Then valid = False
            Return valid
        End Function

        Public Overrides Function calcStandardStateGibbsEnergy(T As Double, P As Double) As Dictionary(Of Chemical, Double)
            Throw New NotImplementedException
        End Function

        Public Overrides Function calcLnActivityAndDerivative(T As Double, P As Double, spec As IEnumerable(Of Chemical)) As Tuple(Of Dictionary(Of Chemical, Double), Dictionary(Of Chemical, Dictionary(Of Chemical, Double)))
            Return EOS.calcLnActivityAndDerivative(T, P, Me, spec)
        End Function

        Public Overrides Function calcVolatileSpeciesFugacity(T As Double, P As Double, molefracs As IEnumerable(Of Double)) As Dictionary(Of VolatileSpecies, Double)
            Throw New NotImplementedException()
        End Function

        Public Function calcFugacity(T As Double, P As Double) As Dictionary(Of VolatileSpecies, Double)
            Return EOS.calcFugacity(T, P, Me)
        End Function

        Public Function calcFugacityCoefficients(T As Double, P As Double) As Dictionary(Of VolatileSpecies, Double)
            Return EOS.calcFugacityCoefficient(T, P, Me)
        End Function

        Public Overrides Function getReportItems() As Tuple(Of Dictionary(Of String, String), List(Of List(Of String)))
            Dim items = MyBase.getReportItems
            Dim itemDict = items.Item1
            Dim fmtD = Function(val As Double) val.ToString("G7")
            Dim table As List(Of List(Of String)) = items.Item2
            ' Adds two header columns to the base report table; the first row is the header.
            table(0).AddRange({"Fugacity Coefficient [-]", "Fugacity (bar)"})
            ' Both fugacity sets are evaluated at the attached fluid's temperature and pressure,
            ' so Fluid must be set.
            Dim fugcoefs = Me.EOS.calcFugacityCoefficient(Me.Fluid.Temperature, Me.Fluid.Pressure, Me)
            Dim fugs = Me.EOS.calcFugacity(Me.Fluid.Temperature, Me.Fluid.Pressure, Me)
            For Each spec In Species
                Dim v_spec = TryCast(spec, VolatileSpecies)
                ' A species' row is the one whose first cell equals its name.
                Dim table_item As List(Of String) = (From L As List(Of String) In table Where L(0) = spec.Name).FirstOrDefault()
                If v_spec IsNot Nothing Then
                    table_item.AddRange({fmtD(fugcoefs(v_spec)), fmtD(fugs(v_spec))})
                End If
            Next
            Dim ans As New Tuple(Of Dictionary(Of String, String), List(Of List(Of String)))(itemDict, table)
            Return ans
        End Function
#End Region
    End Class
End Namespace
