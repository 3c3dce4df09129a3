Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports MathNet.Numerics.RootFinding
Imports MathNet.Numerics.LinearAlgebra

Namespace calcs


    ''' <summary>
    ''' This class (Flash.vb) contains a handful of routines for various
    ''' flash calculations.  
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Flash

        ''' <summary>
        ''' Raised by the multiphase phase-fraction solver when its line search meets a NaN
        ''' objective or a vanishing step; doPTFlash catches any exception from that solver once and
        ''' retries from a free-water starting point.
        ''' </summary>
        Public Class FlashConvergenceException
            Inherits ApplicationException
            Sub New(ByVal message As String)
                MyBase.New(message)
            End Sub

        End Class

        Public Class IterationException
            Inherits Exception
            Sub New(ByVal message As String)
                MyBase.New(message)
            End Sub

        End Class


        ''' <summary>
        ''' Raised by PTFlash when the fluid lacks a gas or oil phase, or when a gas-phase species
        ''' has no same-named counterpart in the oil phase or, with water handled, in the aqueous
        ''' phase.
        ''' </summary>
        Public Class FlashException
            Inherits Exception
            Sub New(ByVal message As String)
                MyBase.New(message)
            End Sub

        End Class

        Private _T, _P As Double
        Private _fluid As Fluid
        Private _gasPhase, _oilPhase As VolatilePhase
        Private _aqPhase As AqueousPhase
        Private _tempPhase As VolatilePhase
        Private _containsWater As Boolean = False
        ''' <summary>
        ''' Index-aligned species arrays: entry i of _oilSpecies and _aqSpecies is the species with
        ''' the same name as _gasSpecies(i). _species is the set the solvers currently work on,
        ''' which doFreeWaterFlash temporarily replaces with a water-free copy.
        ''' </summary>
        Private _gasSpecies(), _oilSpecies(), _aqSpecies(), _species() As VolatileSpecies
        ''' <summary>
        ''' _waterIndex is the position of water in _gasSpecies, or -1 when the flash does not treat
        ''' water; _nSpec follows the length of _species.
        ''' </summary>
        Private _nSpec, _waterIndex As Integer
        Private _phases As List(Of AbstractPhase)
        ''' <summary>
        ''' _phaseTypes, _beta and the columns of _x are parallel: column j of _x is the composition
        ''' of the phase whose fraction is _beta(j) and whose type is _phaseTypes(j).
        ''' </summary>
        Private _phaseTypes() As AbstractPhase.PhaseTypes
        Private _refPhase As Integer
        Private _nPhases As Integer
        Private _beta() As Double
        ''' <summary>
        ''' Both are indexed (species, phase). _K columns hold K values relative to a reference
        ''' phase, and do2PhaseFlashCalc reads only column 0.
        ''' </summary>
        Private _K(,), _x(,) As Double
        Private _z() As Double
        ''' <summary>
        ''' Obtained lazily by verifyEOS and then kept for the lifetime of the instance.
        ''' </summary>
        Private _eos As IFlashEOS

        ''' <summary>
        ''' Runs a complete PT flash on the given fluid and writes the resulting phase fractions,
        ''' present phase types, phase compositions and moles back into it. FlashMode is set at the
        ''' start and cleared near the end, and finishFlash is called last; both are reached only
        ''' when no step in between throws.
        ''' </summary>
        Public Sub PTFlash(ByRef fluid As Fluid)

            ThermoModel.checkAccess(0)

            '
            ' Store Arguments in class level variables so other methods in this
            ' class have access to them.
            '
            _fluid = fluid

            '
            ' Set the FlashMode flag to True
            '
            If Not fluid.FlashMode Then fluid.FlashMode = True
            ' Temperature and pressure are copied into fields here and used unchanged by every
            ' solver call below.
            _T = fluid.Temperature
            _P = fluid.Pressure

            '
            ' Verify that the EOS assigned to the Thermodynamic model implements
            ' the IFlashEOS interface
            '
            verifyEOS()

            '
            ' Identify the phases contained within the fluid.
            '
            _gasPhase = fluid.GasPhase
            _aqPhase = fluid.AqPhase
            _oilPhase = fluid.OilPhase
            ' Gas and oil phases are mandatory because the gas species list defines the component
            ' set and the oil list must mirror it; the aqueous phase is optional.
            If _gasPhase Is Nothing Or _oilPhase Is Nothing Then
                Throw New FlashException("Flash calculation requires a gas, an oil, and optionally an aqueous phase to be defined")
            End If

            '
            ' Determine if the fluid contains a water phase, and a gas
            ' phase containing water
            '
            _containsWater = False
            ' Water is handled only when an aqueous phase exists and the gas phase also lists
            ' water. An aqueous phase without water in the gas list is left out of the flash
            ' entirely, and _aqSpecies is not rebuilt.
            If Not _aqPhase Is Nothing AndAlso Not _gasPhase.getSpeciesByName(ThermoNameList.CHEM_WATER) Is Nothing Then _containsWater = True

            '
            ' Generate list of chemical species from the gas phase.
            '
            _gasSpecies = fluid.GasPhase.VolSpecies.ToArray
            ' The gas-phase species order fixes the index order used by _z, _K, _x and every
            ' composition passed to the EOS.
            _nSpec = _gasSpecies.Length
            _species = _gasSpecies

            '
            ' The "prepareForFlash" subroutine is in place to allow EOS models
            ' to perform whatever analyses need to be made before the flash.
            '
            _eos.prepareForFlash(_species, _T)

            '
            ' Build the arrays of matching species for the oil and aqueous phases.
            '
            Dim aqSpecies As New List(Of VolatileSpecies)
            Dim oilSpecies As New List(Of VolatileSpecies)

            Dim i As Integer = 0
            Dim j As Integer
            ' Looks up each gas species by name in the oil and aqueous phases so that index i
            ' refers to the same chemical in all arrays; a missing match stops the flash. When
            ' water is not handled, _waterIndex is set to -1 on every pass, so no value from an
            ' earlier flash survives.
            For Each gasSpec As VolatileSpecies In _gasSpecies

                Dim oilSpec As VolatileSpecies = CType(fluid.OilPhase.getSpeciesByName(gasSpec.Name), VolatileSpecies)
                If oilSpec Is Nothing Then
                    Throw New FlashException("Species between the phases should match")
                End If
                oilSpecies.Add(oilSpec)

                If _containsWater Then
                    Dim aqSpec As VolatileSpecies = CType(fluid.AqPhase.getSpeciesByName(gasSpec.Name), VolatileSpecies)
                    If aqSpec Is Nothing Then
                        Throw New FlashException("Species between the phases should match")
                    End If
                    aqSpecies.Add(aqSpec)
                    'Remember the position of water for later calculations
                    If aqSpec.Name = ThermoNameList.CHEM_WATER Then
                        _waterIndex = i
                    End If
                Else : _waterIndex = -1
                End If
                i += 1
            Next

            Me._oilSpecies = oilSpecies.ToArray()
            If _containsWater Then
                Me._aqSpecies = aqSpecies.ToArray()
            End If

            '
            ' Determine Rachford-Rice Grand Compositions z by mole fraction
            ' from the overall composition of the fluid.
            '
            Dim OverallVolatileSpecMoleFractions As Dictionary(Of VolatileSpecies, Double) = fluid.OverallVolatileSpecMoleFractions
            ' _z follows _gasSpecies order and is matched to the overall mole fractions by species
            ' name, not by object; a species missing from the dictionary keeps a feed fraction of
            ' zero. For example, gas species {Methane, Water} with overall fractions {Water: 0.3,
            ' Methane: 0.7} give _z = {0.7, 0.3}.
            _z = utils.Utils.Zeros(_nSpec)
            For i = 0 To _nSpec - 1
                For Each kvp As KeyValuePair(Of VolatileSpecies, Double) In OverallVolatileSpecMoleFractions
                    If _gasSpecies(i).Name = kvp.Key.Name Then
                        _z(i) = kvp.Value
                        Exit For
                    End If
                Next
            Next

            ' doPTFlash sets _nPhases, _beta, _x and _phaseTypes, which the code below copies into
            ' the fluid.
            doPTFlash()

            '
            ' Pass the results of the flash calculation back to the fluid.
            ' Set new phase fractions.
            '
            fluid.Beta.Clear()
            ' The fraction map is cleared and rebuilt, so phase types absent from _phaseTypes get
            ' no entry at all.
            fluid.PresentPhaseTypes = _phaseTypes.ToList

            ' Column j of _x is pushed to the phase object matching _phaseTypes(j), together with
            ' that phase's own species array, whose order matches the rows of the column.
            For j = 0 To _nPhases - 1

                '
                ' First add the phase fraction
                '
                fluid.Beta(_phaseTypes(j)) = _beta(j)

                '
                ' Now create array of mole fracs for the phase
                '
                Dim compSetUpdate(_nSpec - 1) As Double
                For i = 0 To _nSpec - 1
                    compSetUpdate(i) = _x(i, j)
                Next
                '
                ' and assign mole fracs to correct phase
                '
                Select Case _phaseTypes(j)
                    Case AbstractPhase.PhaseTypes.Gas
                        fluid.GasPhase.setMoleFracs(_gasSpecies, compSetUpdate)
                    Case AbstractPhase.PhaseTypes.Oil
                        fluid.OilPhase.setMoleFracs(_oilSpecies, compSetUpdate)
                    Case AbstractPhase.PhaseTypes.Aqueous
                        fluid.AqPhase.setMoleFracs(_aqSpecies, compSetUpdate)
                    Case Else

                End Select

            Next

            '
            ' Any phase with a phase fraction of zero is not present,
            ' and is marked as such.
            '
            fluid.resetNonpresentPhases()

            fluid.updateMolesAccordingToFlashResults()

            '
            ' Clear the flash mode flag
            '
            fluid.FlashMode = False

            ' Closes the EOS work opened by prepareForFlash at the start of the flash.
            _eos.finishFlash()

        End Sub

        ''' <summary>
        ''' Decides how many phases exist and fills _nPhases, _beta, _x and _phaseTypes. A stable
        ''' feed yields one phase equal to the feed. Otherwise a two-phase flash runs, and a
        ''' three-phase solve follows only if water is handled and the heavier phase is itself
        ''' unstable.
        ''' </summary>
        Private Sub doPTFlash()

            '
            ' Start with a single phase and test the feed for stability.
            '
            _nPhases = 1

            ' No K values are passed, so the only trivial solution the test rejects is the feed
            ' itself. Item2 carries the K values of the most unstable trial phase, or Nothing when
            ' the feed is stable.
            Dim phaseStabResults = testPhaseStability(_T, _P, _species, _z)
            Dim isPhaseStable As Boolean = phaseStabResults.Item1
            Dim i, j As Integer
            Dim beta1 As Double
            Dim xFirst() As Double
            Dim xSecond() As Double
            Dim stateTest1 As Tuple(Of AbstractPhase.PhaseTypes, Double)
            Dim firstPhaseState As AbstractPhase.PhaseTypes
            Dim gsoil As Double
            Dim stateTest2 As Tuple(Of AbstractPhase.PhaseTypes, Double)
            Dim secondPhaseState As AbstractPhase.PhaseTypes
            Dim beta2 As Double
            Dim mwfirst, mwsecond As Double
            Dim stabtest3 As Tuple(Of Boolean, Double())
            Dim Ktest(,) As Double
            Dim phaseStates As List(Of AbstractPhase.PhaseTypes)
            Dim gsvalue As List(Of Double)
            Dim uniquePhases() As AbstractPhase.PhaseTypes

            '
            ' If the feed is unstable a second phase is introduced.
            '
            If isPhaseStable = False Then
                _nPhases += 1
                '
                ' Create new array of K values for the second phase, and set the first
                ' column equal to the K values determined by the stability test
                '
                _K = utils.Utils.Zeros(_nSpec, _nPhases)
                ' Column 0 receives the trial-phase K values from the stability test; column 1
                ' stays at zero because do2PhaseFlashCalc reads only column 0.
                utils.Utils.setColumn(_K, phaseStabResults.Item2, 0)
            Else

                ' Single-phase result: the EOS decides whether the feed alone is gas, oil or
                ' aqueous, and that phase gets the whole phase fraction.
                Dim stateOfZFromVoid As AbstractPhase.PhaseTypes = _eos.determinePhaseState(_T, _P, _species, _z).Item1

                '
                ' There is only one phase, the feed 
                '
                _x = utils.Utils.Zeros(_nSpec, _nPhases)
                For i = 0 To _nSpec - 1
                    _x(i, 0) = _z(i)
                Next

                _beta = New Double() {1.0}

                _phaseTypes = New AbstractPhase.PhaseTypes() {stateOfZFromVoid}
                Exit Sub
            End If
            '
            ' Do the two phase flash calculation.
            ' This method will set the arrays _x and _beta.
            '
            do2PhaseFlashCalc()

            ' do2PhaseFlashCalc leaves vapor in column 0 and liquid in column 1, with _beta =
            ' {theta, 1 - theta}. The heavier column becomes xFirst, and beta1 is adjusted so that
            ' gsoil = 1 - beta1 is always the fraction of xFirst and beta2 = beta1 the fraction of
            ' xSecond. With theta = 0.3 and the liquid heavier, gsoil = 0.7 and beta2 = 0.3; with
            ' the vapor heavier, beta1 becomes 0.7, so gsoil = 0.3, the vapor fraction now stored
            ' as xFirst.
            beta1 = _beta(0)
            '
            ' Order the phases by molecular weight.
            '
            If calculateMW(utils.Utils.getColumn(_x, 1)) > calculateMW(utils.Utils.getColumn(_x, 0)) Then

                xFirst = utils.Utils.getColumn(_x, 1)
                xSecond = utils.Utils.getColumn(_x, 0)
            Else
                xFirst = utils.Utils.getColumn(_x, 0)
                xSecond = utils.Utils.getColumn(_x, 1)
                beta1 = 1.0 - beta1
            End If

            ' Phase types come from the EOS judging each composition alone, independent of which
            ' Rachford-Rice column it came from.
            stateTest1 = _eos.determinePhaseState(_T, _P, _species, xFirst)
            firstPhaseState = stateTest1.Item1
            gsoil = 1.0 - beta1

            stateTest2 = _eos.determinePhaseState(_T, _P, _species, xSecond)
            secondPhaseState = stateTest2.Item1
            beta2 = beta1

            mwfirst = calculateMW(xFirst)
            mwsecond = calculateMW(xSecond)

            '
            ' Test the heavier phase for stability, using the ratio of the two
            ' phase compositions as the trivial K values.
            '
            Ktest = utils.Utils.Ones(_nSpec, _nPhases)
            ' Ktest has one column per current phase. Column 0 maps xFirst onto xSecond and column
            ' 1 stays at ones, so the stability test treats both existing phases as trivial
            ' solutions and looks only for a new phase. A zero entry in xFirst gives an infinite
            ' or NaN ratio.
            For i = 0 To _nSpec - 1
                Ktest(i, 0) = xSecond(i) / xFirst(i)
            Next
            stabtest3 = testPhaseStability(_T, _P, _species, xFirst, Ktest)

            isPhaseStable = stabtest3.Item1
            ' Without a handled water component, the two-phase result is kept even when the
            ' heavier phase tests unstable; a third phase is sought only for water-containing
            ' systems.
            If (isPhaseStable Or Not _containsWater) Then

                '
                ' Store the results of the two phase flash
                ' in the _x and _beta arrays
                '
                _beta = New Double() {gsoil, beta2}
                ' Heavier phase first and lighter second, matching the order of the fractions
                ' gsoil and beta2.
                _phaseTypes = New AbstractPhase.PhaseTypes() {firstPhaseState, secondPhaseState}

                _x = utils.Utils.Zeros(_nSpec, _nPhases)
                For i = 0 To _nSpec - 1
                    _x(i, 0) = xFirst(i)
                    _x(i, 1) = xSecond(i)
                Next

            Else
                '
                ' The phase stability test failed.  The system is most likely
                ' (at minimum) a three phase system.  
                '

                '
                ' Expand the array _K to three phases.
                '
                _nPhases += 1
                ' ReDim Preserve may only grow the last dimension, which here is the phase
                ' dimension. The first two K columns are overwritten below, and the new third
                ' column stays zero for the reference phase.
                ReDim Preserve _K(_nSpec - 1, _nPhases - 1)
                _x = utils.Utils.Zeros(_nSpec, _nPhases)
                _beta = utils.Utils.Zeros(_nPhases)

                '
                ' Build the initial guess of the new phase from the K values
                ' of the stability test.
                '
                Dim Ktest3 As Double() = Nothing
                Dim x_1_a(_nSpec - 1) As Double
                Dim x_1_b As Double()
                Dim x_1_c As Double()

                ' Because the heavier phase tested unstable, Item2 holds the K values of its most
                ' unstable trial phase relative to xFirst. Multiplying by xFirst and normalising
                ' gives the starting composition of the new phase.
                Ktest3 = stabtest3.Item2
                For i = 0 To _nSpec - 1
                    x_1_a(i) = Ktest3(i) * xFirst(i)
                Next
                utils.Utils.Normalize(x_1_a)

                x_1_b = _eos.calcFugacityCoefficents(_T, _P, _species, x_1_a, AbstractPhase.PhaseTypes.NotSpecified, Double.NaN)
                x_1_c = _eos.calcFugacityCoefficents(_T, _P, _species, xFirst, AbstractPhase.PhaseTypes.NotSpecified, Double.NaN)

                ' Starting layout for the three-phase solver: column 0 holds the lighter phase,
                ' column 1 the new trial phase and column 2 the heavier phase, with K values taken
                ' relative to the heavier phase.
                For i = 0 To _nSpec - 1
                    _K(i, 0) = xSecond(i) / xFirst(i)
                    _K(i, 1) = x_1_a(i) / xFirst(i)
                    _x(i, 0) = xSecond(i)
                    _x(i, 1) = x_1_a(i)
                    _x(i, 2) = xFirst(i)
                Next

                '
                ' Set the initial guess of the new phase fraction to something small.
                ' 
                _beta(0) = beta2
                ' The two known phases keep their two-phase fractions and the new phase starts at
                ' 0.1 before normalisation, so every starting fraction is positive and the new
                ' phase begins small.
                _beta(2) = gsoil

                _beta(1) = 0.1
                utils.Utils.Normalize(_beta)

                ' Any exception from the first multiphase attempt triggers one retry from the
                ' water-free starting point built by doFreeWaterFlash; an exception from the retry
                ' propagates to PTFlash.
                Try
                    do3PhaseFlashCalc()
                Catch ex As Exception
                    doFreeWaterFlash()
                    do3PhaseFlashCalc()
                End Try

                '
                ' Check the phases to see if more than one
                ' has converged into the same phase state.
                '
                phaseStates = New List(Of AbstractPhase.PhaseTypes)
                ' do3PhaseFlashCalc may have dropped phases whose fraction vanished, so _nPhases
                ' can now be 2. Each surviving column is retyped, and the second value returned by
                ' determinePhaseState is kept for tie-breaking.
                gsvalue = New List(Of Double)
                For j = 0 To _nPhases - 1
                    Dim jnk = _eos.determinePhaseState(_T, _P, _species, utils.Utils.getColumn(_x, j))
                    Dim p As AbstractPhase.PhaseTypes = jnk.Item1
                    phaseStates.Add(p)
                    gsvalue.Add(jnk.Item2)
                Next
                uniquePhases = phaseStates.Distinct.ToArray

                ' Repeated types are resolved only for the two patterns below; any other repeat
                ' raises an exception.
                If uniquePhases.Count <> phaseStates.Count Then
                    Dim ind_gas As New List(Of Integer)
                    Dim ind_oil As New List(Of Integer)
                    Dim ind_aq As New List(Of Integer)
                    'Identify duplicates
                    For j = 0 To _nPhases - 1
                        If phaseStates(j) = AbstractPhase.PhaseTypes.Gas Then
                            ind_gas.Add(j)
                        ElseIf phaseStates(j) = AbstractPhase.PhaseTypes.Oil Then
                            ind_oil.Add(j)
                        ElseIf phaseStates(j) = AbstractPhase.PhaseTypes.Aqueous Then
                            ind_aq.Append(j)
                        End If
                    Next

                    ' With two gas-typed phases and no oil, the one with the smaller gsvalue is
                    ' relabelled oil; with two oil-typed phases and no gas, the one with the
                    ' larger gsvalue becomes gas. Only the labels change, not the compositions or
                    ' fractions, and on equal values Array.IndexOf picks the first.
                    If ind_gas.Count = 2 And ind_oil.Count = 0 Then
                        'Convert one gas phase into an oil
                        Dim gvals() As Double = {gsvalue(ind_gas(0)), gsvalue(ind_gas(1))}
                        Dim ind As Integer = Array.IndexOf(gvals, gvals.Min)
                        phaseStates(ind_gas(ind)) = AbstractPhase.PhaseTypes.Oil
                    ElseIf ind_oil.Count = 2 And ind_gas.Count = 0 Then
                        Dim gvals2() As Double = {gsvalue(ind_oil(0)), gsvalue(ind_oil(1))}
                        Dim ind2 As Integer = Array.IndexOf(gvals2, gvals2.Max)
                        phaseStates(ind_oil(ind2)) = AbstractPhase.PhaseTypes.Gas
                    Else
                        Throw New Exception("Confusion in determine fluid states!")
                    End If
                End If

                ' The final types stay aligned with the columns of _x and _beta as the solver left
                ' them.
                _phaseTypes = phaseStates.ToArray()
            End If

        End Sub

        ''' <summary>
        ''' Called only from the three-phase branch of doPTFlash, which requires _containsWater, so
        ''' _waterIndex points at water in _species. It temporarily swaps _species, _nSpec and _z
        ''' for water-free versions while the two-phase solver runs, and restores them when that
        ''' water-free feed is unstable.
        ''' </summary>
        Private Sub doFreeWaterFlash()
            '
            ' Remove water from the feed, flash the remaining components as a two
            ' phase system, and then build an initial guess for a three phase system
            ' in which the aqueous phase is almost pure water.
            '
            Dim i As Integer

            ' Copies of the feed composition, K values and species.
            Dim z As Double() = CType(_z.Clone(), Double())
            ' _z and _species are cloned so the full feed and species list can be restored after
            ' the water-free flash overwrites the shared fields.
            Dim K As Double(,) = CType(_K.Clone(), Double(,))
            Dim species As VolatileSpecies() = CType(_species.Clone(), VolatileSpecies())

            '
            ' Create temporary species & mole fraction vectors
            ' that are free of water.
            '
            Dim sp() As VolatileSpecies = _species
            ' Water is dropped by name from the species and by _waterIndex from the feed. Both
            ' give the same position because _species and _z share the gas-species order.
            Dim tempSpecies() As VolatileSpecies = sp.Where(Function(spec As VolatileSpecies) spec.Name <> ThermoNameList.CHEM_WATER).ToArray()
            _species = tempSpecies
            _nSpec = _species.Length

            Dim watervalue As Double = _z(_waterIndex)

            Dim tempZ() As Double = z.Where(Function(val As Double, index As Integer) index <> _waterIndex).ToArray() 'eliminating the water value
            ' The remaining fractions are renormalised so the water-free feed is a composition in
            ' its own right for the stability test and Rachford-Rice.
            utils.Utils.Normalize(tempZ)
            _z = tempZ

            ' _K is resized to two columns for the water-free species set before the stability
            ' test seeds column 0.
            _K = New Double(_nSpec - 1, 1) {}
            Dim stabtest As Tuple(Of Boolean, Double()) = testPhaseStability(_T, _P, _species, _z)

            ' Only an unstable water-free feed produces a new three-phase starting point.
            If stabtest.Item1 = False Then

                utils.Utils.setColumn(_K, stabtest.Item2, 0)
                do2PhaseFlashCalc()

                ' alpha is the liquid fraction 1 - theta of the water-free split, read before the
                ' columns are reordered by weight.
                Dim alpha As Double = _beta(1)
                _z = z

                '
                ' Determine which of the two phases is the heavier one.
                '
                Dim oilfrac As Double() = utils.Utils.getColumn(_x, 1)
                Dim gasfrac As Double() = utils.Utils.getColumn(_x, 0)

                ' calculateMW still sees the water-free species here, matching the two-phase
                ' columns; the heavier column is taken as the oil.
                If calculateMW(gasfrac) > calculateMW(oilfrac) Then
                    oilfrac = utils.Utils.getColumn(_x, 0)
                    gasfrac = utils.Utils.getColumn(_x, 1)
                End If

                '
                ' Restore the full species list and feed composition.
                '
                _species = species
                _nSpec = _species.Length
                _z = z

                '
                ' Add a small amount of water to the hydrocarbon phases
                ' and build the initial guess for the 3 phase flash calc.
                '
                Dim oilgasfractemp() As Double = utils.Utils.insertValue(oilfrac, 0.001, _waterIndex)
                ' insertValue receives _waterIndex so the hydrocarbon compositions regain a water
                ' entry at the restored species position: 0.001 in the oil guess and 0.01 in the
                ' gas guess, before both are normalised.
                Dim gasfractemp() As Double = utils.Utils.insertValue(gasfrac, 0.01, _waterIndex)
                utils.Utils.Normalize(oilgasfractemp)
                utils.Utils.Normalize(gasfractemp)

                ' The aqueous guess is 0.999 water, with the remaining 0.001 shared among the
                ' other species in proportion to the oil guess; a species at 0.4 in the oil gets
                ' 0.0004 in the aqueous column.
                Dim aquasousarr(_nSpec - 1) As Double
                aquasousarr(_waterIndex) = 0.999
                Dim totalBetaVal As Double
                For i = 0 To _nSpec - 1
                    If i <> _waterIndex Then
                        aquasousarr(i) = (1.0 - 0.999) * oilgasfractemp(i)
                    End If
                Next

                ' Column order is gas, aqueous, oil, and the oil column serves as the reference
                ' phase for the K values below.
                _x = New Double(_nSpec - 1, 2) {}
                _K = New Double(_nSpec - 1, 2) {}
                utils.Utils.setColumn(_x, gasfractemp, 0)
                utils.Utils.setColumn(_x, aquasousarr, 1)
                utils.Utils.setColumn(_x, oilgasfractemp, 2)

                ' K values are the ratios of the gas and aqueous guesses to the oil guess; the
                ' third column of _K stays zero.
                For i = 0 To _nSpec - 1
                    _K(i, 0) = _x(i, 0) / _x(i, 2)
                    _K(i, 1) = _x(i, 1) / _x(i, 2)
                Next

                '
                ' Phase fractions: the aqueous phase takes the water of the feed.
                '
                _beta = {(1 - watervalue) * (1 - alpha), watervalue, (1 - watervalue) * alpha}
                ' The phase fractions just assigned give the aqueous phase the feed's water
                ' fraction and split the rest by the water-free result. For example, water 0.2 and
                ' alpha 0.6 give {0.32, 0.2, 0.48}, which sums to 1.
                totalBetaVal = _beta.Sum()

            Else

            End If
        End Sub


        ''' <summary>
        ''' Mole-fraction-weighted molecular weight over the first _nSpec entries, using the MW of
        ''' each species in the current _species set. x must follow that same species order, so
        ''' during doFreeWaterFlash it must be a water-free vector.
        ''' </summary>
        Private Function calculateMW(ByVal x() As Double) As Double
            '
            ' Function calculates the molecular weight of the mixture given by
            ' the array of mole fractions
            Dim mw As Double = 0.0
            For i = 0 To _nSpec - 1
                mw += x(i) * _species(i).MW
            Next
            Return mw
        End Function

        ''' <summary>
        ''' Reads K values from column 0 of _K. It first pulls them into a range where the
        ''' Rachford-Rice equation has a root in (0, 1), then refines them by successive
        ''' substitution on the fugacities.
        ''' </summary>
        Private Sub do2PhaseFlashCalc()
            '
            ' Calculate the solution of the Rachford-Rice equation
            ' for the given equation of state.
            '
            ' The equation reads:
            '
            '                S           z(i) * (K(i)-1)
            '               sum   --------------------------- = 0
            '               i=1   1 + beta * (K(i) - 1)
            '

            Dim K() As Double = utils.Utils.getColumn(_K, 0)

            Dim xL(_nSpec - 1), xV(_nSpec - 1) As Double
            Dim RRCount As Integer = 0
            Dim oilPhaseState, gasPhaseState As AbstractPhase.PhaseTypes
            Dim beta As Double
            Dim debug_bool As Boolean = True

            If debug_bool = True Then
                RRCount = 0

                ' Bound check on the Rachford-Rice function f(beta): aRR is f(0) = sum z*K - 1 and
                ' bRR is f(1) = 1 - sum z/K. A root between 0 and 1 needs f(0) > 0 and f(1) < 0,
                ' checked with a 0.0001 margin. With z = {0.5, 0.5} and K = {2, 0.4}, aRR = 0.2
                ' and bRR = -0.5, so the loop exits at once.
                Do
                    Dim aRR As Double = -1.0
                    Dim bRR As Double = 1.0
                    For i = 0 To _nSpec - 1
                        aRR += _z(i) * K(i)
                        bRR -= _z(i) / K(i)
                    Next i

                    '
                    ' If the feed lies outside the two phase region for the current K values,
                    ' estimate the incipient phase and update the K values.
                    '
                    If aRR <= 0.0001 Or bRR >= -0.0001 Then

                        ' When f(0) is too small, the feed behaves as all liquid: the incipient
                        ' vapor is taken proportional to z*K and the liquid equals the feed. The
                        ' other branch mirrors this, with an incipient liquid proportional to z/K
                        ' when f(1) is not negative enough.
                        If aRR <= 0.0001 Then
                            Dim sumiviki As Double = 0.0
                            For i = 0 To _nSpec - 1
                                sumiviki += _z(i) * K(i)
                            Next
                            For i = 0 To _nSpec - 1
                                xV(i) = _z(i) * K(i) / sumiviki
                                xL(i) = _z(i)
                            Next
                        ElseIf bRR >= -0.0001 Then
                            Dim sumivz_over_iki As Double = 0.0
                            For i = 0 To _nSpec - 1
                                sumivz_over_iki += _z(i) / K(i)
                            Next
                            For i = 0 To _nSpec - 1
                                xV(i) = _z(i)
                                xL(i) = _z(i) / K(i) / sumivz_over_iki
                            Next
                        End If

                        ' Each trial phase is typed and its fugacity coefficients are computed for
                        ' that type. The new K value is phiL/phiV, the ratio at which the two
                        ' fugacities of a species would be equal.
                        oilPhaseState = _eos.determinePhaseState(_T, _P, _species, xL).Item1
                        gasPhaseState = _eos.determinePhaseState(_T, _P, _species, xV).Item1
                        Dim xLFug() As Double = _eos.calcFugacityCoefficents(_T, _P, _species, xL, oilPhaseState, Double.NaN)
                        Dim xVFug() As Double = _eos.calcFugacityCoefficents(_T, _P, _species, xV, gasPhaseState, Double.NaN)
                        For i = 0 To _nSpec - 1
                            K(i) = xLFug(i) / xVFug(i)
                        Next i
                    Else
                        Exit Do
                    End If

                    ' The loop runs at most 11 times. RRCount is not reset afterwards, so these
                    ' passes also count toward the 2000-iteration limit of the substitution loop.
                    RRCount += 1
                Loop While RRCount <= 10

            End If

            '
            ' Successive substitution on the K values until the fugacities match.
            '
            Dim RecentVectors As New Queue(Of Double())(3)
            Dim diagnosticList As New List(Of Double)
            Dim objdeclaration As New List(Of AbstractPhase.PhaseTypes)
            Dim decphase As New List(Of AbstractPhase.PhaseTypes)

            Dim logDotProduct = Function(j_ind As Integer, k_ind As Integer) As Double
                                    Dim prev As Double() = RecentVectors(2 - j_ind)
                                    Dim prev2 As Double() = RecentVectors(2 - k_ind)
                                    Dim sum As Double = 0.0
                                    For i = 0 To _nSpec - 1
                                        sum += Math.Log(prev(i)) * Math.Log(prev2(i))
                                    Next
                                    Return sum
                                End Function

            ' Successive substitution: each pass solves Rachford-Rice for the current K values and
            ' stops when the squared fugacity-ratio error in Item15 falls below 1e-13; otherwise
            ' it scales each K by the liquid-to-vapor fugacity ratio.
            While True
                Dim newStabTest = TwoPhaseFlashObjFunc(K)
                Dim dFug As Double() = newStabTest.Item10
                ' Items 6 and 7 of the result are the liquid and vapor fugacities x*P*phi and
                ' y*P*phi.
                Dim phi_from_liq As Double() = newStabTest.Item6
                Dim phi_from_gas As Double() = newStabTest.Item7
                dFug = newStabTest.Item10
                xL = newStabTest.Item2
                xV = newStabTest.Item3
                beta = newStabTest.Item1

                ' The queue keeps only the three most recent fugacity-ratio vectors.
                RecentVectors.Enqueue(newStabTest.Item11)
                If RecentVectors.Count > 3 Then RecentVectors.Dequeue()

                Dim debug_error As Double = newStabTest.Item15

                If debug_error < 0.0000000000001 Then Exit While

                ' Update the K values with the ratio of the fugacities.
                For i = 0 To _nSpec - 1
                    ' K grows when the liquid fugacity exceeds the vapor fugacity: a ratio of 1.02
                    ' raises K by 2 percent, and K stops changing once the two fugacities agree.
                    K(i) = K(i) * (phi_from_liq(i) / phi_from_gas(i))
                Next i
                '
                ' Increment the iteration counter
                '
                RRCount = RRCount + 1

                If RRCount > 2000 Then Throw New ExcessiveIterationException("Too many iterations in two phase flash.")
            End While

            ' Vapor composition goes in column 0 and liquid in column 1, with theta as the vapor
            ' fraction; doPTFlash and doFreeWaterFlash both rely on this order.
            _x = utils.Utils.Zeros(_nSpec, 2)
            utils.Utils.setColumn(_x, xV, 0) 'vapor 
            utils.Utils.setColumn(_x, xL, 1) 'liquid 
            _beta = New Double() {beta, 1.0 - beta}

        End Sub

        ''' <summary>
        ''' Evaluates one Rachford-Rice solution and its fugacity data for fixed K values, reading
        ''' _z, _nSpec, _T, _P and _species from the fields. The fifteen tuple items are, in order:
        ''' theta, liquid x, vapor y, their two phase states, liquid and vapor fugacities, liquid
        ''' and vapor fugacity coefficients, vapor-minus-liquid fugacity differences,
        ''' liquid-over-vapor fugacity ratios, the two log-fugacity sums, daG and the squared ratio
        ''' error.
        ''' </summary>
        Private Function TwoPhaseFlashObjFunc(ByVal KValues As Double()) As (Double, Double(), Double(), AbstractPhase.PhaseTypes, AbstractPhase.PhaseTypes, Double(), Double(), Double(), Double(), Double(), Double(), Double, Double, Double, Double)
            '
            ' Solves the Rachford-Rice equation for the given K values and
            ' returns the vapor fraction theta, the liquid (x) and vapor (y)
            ' compositions, their phase states, the component fugacities,
            ' the fugacity coefficients, the fugacity differences and ratios,
            ' the log-fugacity sums, the gibbs energy and the squared error.
            '
            Dim objResult As (Double, Double(), Double(), AbstractPhase.PhaseTypes, AbstractPhase.PhaseTypes, Double(), Double(), Double(), Double(), Double(), Double(), Double, Double, Double, Double)

            Dim rachfordRiceFunction = Function(b As Double) As Double
                                           Dim sum As Double = 0.0
                                           For i = 0 To _nSpec - 1
                                               sum += _z(i) * (KValues(i) - 1.0) / (1.0 + b * (KValues(i) - 1.0))
                                           Next
                                           Return sum
                                       End Function

            ' f(0) and f(1) are evaluated first because Brent's method in MathNet needs a sign
            ' change between the two ends of the bracket.
            Dim debug_converge1 As Double = rachfordRiceFunction(0.0)
            Dim debug_converge2 As Double = rachfordRiceFunction(1.0)
            Dim theta As Double
            Dim x(), y(), fugL(), fugV(), dFug() As Double
            Dim liquidState, vaporState As AbstractPhase.PhaseTypes
            Dim phiL(), phiV(), fugRatio() As Double
            Dim lnSumL, lnSumV, errorSum, daG As Double

            ' With no sign change there is no root in [0, 1], so theta comes from LinAlg.ArgMax
            ' over the two endpoint magnitudes instead of from a root search.
            If debug_converge1 * debug_converge2 > 0.0 Then
                theta = utils.mathematics.linalg.LinAlg.ArgMax(New Double() {Math.Abs(debug_converge1), Math.Abs(debug_converge2)})
            Else
                ' Brent search to an accuracy of 1e-8 in at most 100 iterations; a failure to
                ' converge surfaces as an exception from MathNet.
                theta = Brent.FindRoot(rachfordRiceFunction, 0.0, 1.0, 0.00000001, 100)
            End If

            x = New Double(_nSpec - 1) {}
            y = New Double(_nSpec - 1) {}
            fugL = New Double(_nSpec - 1) {}
            fugV = New Double(_nSpec - 1) {}
            dFug = New Double(_nSpec - 1) {}
            fugRatio = New Double(_nSpec - 1) {}

            For i = 0 To _nSpec - 1
                ' Liquid x = z / (1 + theta*(K - 1)) and vapor y = K*x. For z = {0.5, 0.5} and K =
                ' {2, 0.5}, f(0) = 0.25 and f(1) = -0.25, and the root is theta = 0.5. That gives
                ' x = {0.333, 0.667} and y = {0.667, 0.333}, both summing to 1.
                x(i) = _z(i) / (1.0 + theta * (KValues(i) - 1.0))
                y(i) = KValues(i) * x(i)
            Next

            '
            ' Determine the phase states and the fugacity coefficients
            '
            liquidState = _eos.determinePhaseState(_T, _P, _species, x).Item1
            ' Each composition is typed by the EOS rather than assumed to be liquid or vapor, and
            ' its fugacity coefficients are computed for that type.
            vaporState = _eos.determinePhaseState(_T, _P, _species, y).Item1
            phiL = _eos.calcFugacityCoefficents(_T, _P, _species, x, liquidState, Double.NaN)
            phiV = _eos.calcFugacityCoefficents(_T, _P, _species, y, vaporState, Double.NaN)

            lnSumL = 0.0
            lnSumV = 0.0
            errorSum = 0.0

            For i = 0 To _nSpec - 1
                '
                ' determine fugacities for each phase and each component.
                '
                fugL(i) = x(i) * _P * phiL(i)
                ' Fugacity is mole fraction times P times phi. errorSum adds (fL/fV - 1)^2 over
                ' species and is zero exactly when all fugacities match. A zero mole fraction
                ' makes its log term 0 * -Infinity, which is NaN.
                fugV(i) = y(i) * _P * phiV(i)
                dFug(i) = fugV(i) - fugL(i)
                fugRatio(i) = fugL(i) / fugV(i)
                lnSumL += x(i) * Math.Log(fugL(i))
                lnSumV += y(i) * Math.Log(fugV(i))
                errorSum += (fugL(i) / fugV(i) - 1.0) ^ 2
            Next

            '
            ' Calculate the gibbs free energy (daG)
            '
            daG = theta * lnSumV + (1.0 - theta) * lnSumL

            objResult = (theta, x, y, liquidState, vaporState, fugL, fugV, phiL, phiV, dFug, fugRatio, lnSumL, lnSumV, daG, errorSum)
            Return objResult
        End Function

        ''' <summary>
        ''' Takes the phase layout as given: _nPhases columns in _x matching _beta, with _K not
        ''' read. On success, inactive phases are removed, so _nPhases, _x and _beta shrink to the
        ''' active phases in their original order.
        ''' </summary>
        Private Sub do3PhaseFlashCalc()
            '
            ' This subroutine solves a multiphase Rachford-Rice flash problem,
            ' starting from the current compositions _x and phase fractions _beta.
            ' The inner loop minimizes the objective function over the phase
            ' fractions with a Newton method (inactive phases are removed from the
            ' active set); the outer loop updates the fugacity coefficients until
            ' the fugacities of all phases agree.
            '
            Dim _speciesIndex As Integer = 0
            Dim _phaseIndex As Integer = 0
            ' _fugacities holds fugacity coefficients phi per species and phase, while fug holds
            ' the fugacities x*P*phi used for the convergence check.
            Dim _fugacities(_nSpec - 1, _nPhases - 1) As Double
            Dim outerCount, col As Integer
            Dim fug(_nSpec - 1, _nPhases - 1) As Double
            ' dif has one column fewer than the phase count because each phase is compared with
            ' the last active phase.
            Dim dif(_nSpec - 1, _nPhases - 2) As Double
            Dim activeSet(_nPhases - 1) As Integer
            outerCount = 0
            Dim phaseStates(_nPhases - 1) As AbstractPhase.PhaseTypes

            '
            ' Calculate initial fugacity coefficients for each phase.
            '
            For _phaseIndex = 0 To _nPhases - 1
                phaseStates(_phaseIndex) = _eos.determinePhaseState(_T, _P, _species, utils.Utils.getColumn(_x, _phaseIndex)).Item1
                Dim phi() As Double = _eos.calcFugacityCoefficents(_T, _P, _species, utils.Utils.getColumn(_x, _phaseIndex), phaseStates(_phaseIndex), Double.NaN)
                For _speciesIndex = 0 To _nSpec - 1
                    _fugacities(_speciesIndex, _phaseIndex) = phi(_speciesIndex)
                Next
                activeSet(_phaseIndex) = 1
            Next

            '
            ' Objective function of the phase fractions.  Returns the value of the
            ' function and the sums of beta/phi for each species.
            '
            Dim evaluateStateObjective = Function(betaTrial As Double()) As Tuple(Of Double, Double())
                                             ' Objective Q(beta) = sum of beta - sum_i z_i
                                             ' ln(s_i), with s_i = sum_j beta_j/phi_ij. The lambda
                                             ' reuses the method's _speciesIndex and _phaseIndex
                                             ' as loop counters, so it must not be called inside
                                             ' loops over those variables. Example: one species
                                             ' with z = 1, phi = {1, 2} and beta = {0.5, 0.5}
                                             ' gives s = 0.75 and Q = 1 - ln 0.75, about 1.288.
                                             Dim sumTerms(_nSpec - 1) As Double
                                             Dim lnSum, objective As Double
                                             For _speciesIndex = 0 To _nSpec - 1
                                                 For _phaseIndex = 0 To _nPhases - 1
                                                     sumTerms(_speciesIndex) += betaTrial(_phaseIndex) / _fugacities(_speciesIndex, _phaseIndex)
                                                 Next
                                             Next
                                             lnSum = 0.0
                                             For _speciesIndex = 0 To _nSpec - 1
                                                 lnSum += _z(_speciesIndex) * Math.Log(sumTerms(_speciesIndex))
                                             Next
                                             objective = betaTrial.Sum() - lnSum
                                             Return New Tuple(Of Double, Double())(objective, sumTerms)
                                         End Function

            ' mask starts as all ones and diagFix as all zeros, so the full Hessian is used until
            ' a phase is deactivated.
            Dim mask(,) As Double = utils.Utils.Ones(_nPhases, _nPhases)
            Dim diagFix(,) As Double = utils.Utils.Zeros(_nPhases, _nPhases)

            Do
                Dim innerCount As Integer = 0
                Dim result As Tuple(Of Double, Double()) = evaluateStateObjective(_beta)
                Dim prevObj As Double = result.Item1
                Dim currObj As Double = prevObj
                Dim sumTerms As Double() = result.Item2
                Dim innerConverged As Boolean = False

                ' The inner loop has no iteration cap of its own; it ends on convergence or
                ' through an exception from the line search.
                Do
                    innerCount += 1

                    '
                    ' Gradient of the objective function
                    '
                    Dim gradient() As Double = utils.Utils.Ones(_nPhases)
                    ' The gradient is dQ/dbeta_j = 1 - sum_i z_i/(s_i*phi_ij). For an active phase
                    ' it is zero at the minimum, which is the same as the compositions
                    ' z_i/(s_i*phi_ij) summing to one.
                    For _phaseIndex = 0 To _nPhases - 1
                        Dim gradSum As Double = 0.0
                        For _speciesIndex = 0 To _nSpec - 1
                            gradSum += _z(_speciesIndex) / sumTerms(_speciesIndex) / _fugacities(_speciesIndex, _phaseIndex)
                        Next
                        gradient(_phaseIndex) -= gradSum
                    Next

                    '
                    ' Hessian of the objective function
                    '
                    Dim hessian(,) As Double = utils.Utils.Zeros(_nPhases, _nPhases)
                    ' Hessian entries are sum_i z_i/(s_i^2*phi_ij*phi_ik); the 1e-10 added to the
                    ' diagonal keeps the matrix from being exactly singular.
                    For _phaseIndex = 0 To _nPhases - 1
                        For col = 0 To _nPhases - 1
                            Dim hessSum As Double = 0.0
                            For _speciesIndex = 0 To _nSpec - 1
                                hessSum += _z(_speciesIndex) / (sumTerms(_speciesIndex) ^ 2 * _fugacities(_speciesIndex, _phaseIndex) * _fugacities(_speciesIndex, col))
                            Next
                            hessian(_phaseIndex, col) = hessSum
                            If _phaseIndex = col Then
                                hessian(_phaseIndex, col) += 0.0000000001
                            End If
                        Next
                    Next

                    '
                    ' Remove the inactive phases from the problem
                    '
                    For _phaseIndex = 0 To _nPhases - 1
                        ' Gradient entries of inactive phases are zeroed, and the Hessian is
                        ' multiplied by mask and shifted by diagFix, before the Newton step is
                        ' formed.
                        gradient(_phaseIndex) *= activeSet(_phaseIndex)
                        For col = 0 To _nPhases - 1
                            hessian(_phaseIndex, col) = hessian(_phaseIndex, col) * mask(_phaseIndex, col) + diagFix(_phaseIndex, col)
                        Next
                    Next

                    Dim hessMat As Matrix(Of Double) = CreateMatrix.DenseOfArray(hessian)
                    Dim gradVec As Vector(Of Double) = CreateVector.DenseOfArray(gradient)
                    ' The Newton step is computed from the full inverse in MathNet and applied to
                    ' every phase fraction.
                    Dim stepVec As Vector(Of Double) = hessMat.Inverse() * -gradVec
                    Dim stepArr As Double() = stepVec.ToArray()
                    Dim stepSize As Double = 1.0
                    Dim newBeta(_nPhases - 1) As Double
                    Dim negativeBeta As Boolean = False

                    For _phaseIndex = 0 To _nPhases - 1
                        newBeta(_phaseIndex) = _beta(_phaseIndex) + stepSize * stepArr(_phaseIndex)
                        If newBeta(_phaseIndex) < 0.0 Then negativeBeta = True
                    Next

                    '
                    ' Limit the step so that no phase fraction becomes negative
                    '
                    If negativeBeta Then
                        ' If the full step makes any fraction negative, the step is shortened so
                        ' that the phase with the most negative new fraction lands exactly on
                        ' zero. For example, beta = 0.1 with a step of -0.3 would give -0.2, so
                        ' the step size becomes 0.1/0.3 and that fraction ends at zero.
                        Dim minIndex As Integer = Array.IndexOf(newBeta, newBeta.Min())
                        Dim minBeta As Double = _beta(minIndex)
                        stepSize = -minBeta / stepArr(minIndex)
                        For _phaseIndex = 0 To _nPhases - 1
                            newBeta(_phaseIndex) = _beta(_phaseIndex) + stepSize * stepArr(_phaseIndex)
                        Next
                    End If

                    '
                    ' Line search
                    '
                    Do
                        ' Backtracking line search: the first trial whose objective does not
                        ' exceed prevObj is accepted, and otherwise the step is halved. A NaN
                        ' objective or a step below 1e-16 raises FlashConvergenceException.
                        result = evaluateStateObjective(newBeta)
                        Dim trialObj As Double = result.Item1
                        sumTerms = result.Item2
                        If trialObj <= prevObj Then
                            _beta = newBeta
                            prevObj = currObj
                            currObj = trialObj
                            Exit Do
                        End If
                        If Double.IsNaN(trialObj) Or _beta.Any(Function(betaVal As Double) Double.IsNaN(betaVal)) Then
                            Throw New FlashConvergenceException("NaN value in multiphase 3 phase solver.")
                        End If
                        stepSize *= 0.5
                        For _phaseIndex = 0 To _nPhases - 1
                            newBeta(_phaseIndex) = _beta(_phaseIndex) + stepSize * stepArr(_phaseIndex)
                        Next
                        If stepSize < 1.0E-16 Then Throw New FlashConvergenceException("Step size is really small in multiphase 3 phase RR solver!")
                    Loop

                    '
                    ' Remove phases whose fraction has vanished
                    '
                    Dim phaseRemoved As Boolean = False
                    ' A phase whose fraction falls below 1e-16, such as one set exactly to zero by
                    ' the step limit, leaves the active set. mask and diagFix are then rebuilt
                    ' from the identity over all inactive phases.
                    For _phaseIndex = 0 To _nPhases - 1
                        If Math.Abs(_beta(_phaseIndex)) < 1.0E-16 And activeSet(_phaseIndex) = 1 Then
                            activeSet(_phaseIndex) = 0
                            phaseRemoved = True
                        End If
                    Next

                    If phaseRemoved Then
                        mask = utils.Utils.Ones(_nPhases, _nPhases)
                        diagFix = utils.Utils.Eye(_nPhases)
                        For _phaseIndex = 0 To _nPhases - 1
                            If activeSet(_phaseIndex) = 0 Then
                                For col = 0 To _nPhases - 1
                                    mask(_phaseIndex, col) = 0.0
                                    mask(col, _phaseIndex) = 0.0
                                Next
                                diagFix(_phaseIndex, _phaseIndex) = 0.0
                            End If
                        Next
                    End If

                    '
                    ' On convergence, reactivate an inactive phase with a negative
                    ' gradient; otherwise the inner loop is finished.
                    '
                    If gradVec.Norm(2.0) < 0.00000001 Or stepVec.InfinityNorm() < 0.000001 Then
                        ' Convergence needs a gradient norm below 1e-8 or a largest step component
                        ' below 1e-6. At most one inactive phase with a negative gradient entry is
                        ' reactivated per check, tracked by allPositive; if none is, the inner
                        ' loop ends.
                        Dim allPositive As Boolean = True
                        For _phaseIndex = 0 To _nPhases - 1
                            If gradient(_phaseIndex) < 0.0 And activeSet(_phaseIndex) = 0 And allPositive Then
                                activeSet(_phaseIndex) = 1
                                mask = utils.Utils.Ones(_nPhases, _nPhases)
                                diagFix = utils.Utils.Eye(_nPhases)
                                For _speciesIndex = 0 To _nPhases - 1
                                    If activeSet(_speciesIndex) = 0 Then
                                        For col = 0 To _nPhases - 1
                                            mask(_speciesIndex, col) = 0.0
                                            mask(col, _speciesIndex) = 0.0
                                        Next
                                        diagFix(_speciesIndex, _speciesIndex) = 0.0
                                    End If
                                Next
                                allPositive = False
                            End If
                        Next
                        If allPositive Then
                            innerConverged = True
                            Exit Do
                        End If
                    End If
                Loop

                If Not innerConverged Then Throw New Exception("Inner loop 3 phase RR did not succeed")

                ' The objective is evaluated again at the accepted fractions so that sumTerms
                ' matches _beta for the composition update.
                result = evaluateStateObjective(_beta)
                currObj = result.Item1
                sumTerms = result.Item2

                '
                ' Update the compositions of the phases
                '
                For _phaseIndex = 0 To _nPhases - 1
                    If activeSet(_phaseIndex) = 1 Then
                        For _speciesIndex = 0 To _nSpec - 1
                            ' Active compositions are x_ij = z_i/(s_i*phi_ij), which sum to one
                            ' only at the inner minimum; inactive columns are set to zero.
                            _x(_speciesIndex, _phaseIndex) = _z(_speciesIndex) / sumTerms(_speciesIndex) * 1.0 / _fugacities(_speciesIndex, _phaseIndex)
                        Next
                    Else
                        For _speciesIndex = 0 To _nSpec - 1
                            _x(_speciesIndex, _phaseIndex) = 0.0
                        Next
                    End If
                Next

                '
                ' Update the fugacity coefficients and fugacities of the active phases
                '
                For _phaseIndex = 0 To _nPhases - 1
                    ' Fugacity coefficients are refreshed only for active phases, from the
                    ' compositions just computed, and fugacities follow as phi*x*P. The next inner
                    ' solve uses these new coefficients.
                    If activeSet(_phaseIndex) = 1 Then
                        Dim column() As Double = utils.Utils.getColumn(_x, _phaseIndex)
                        Dim state As AbstractPhase.PhaseTypes = _eos.determinePhaseState(_T, _P, _species, column).Item1
                        Dim phiNew() As Double = _eos.calcFugacityCoefficents(_T, _P, _species, column, state, Double.NaN)
                        For _speciesIndex = 0 To _nSpec - 1
                            _fugacities(_speciesIndex, _phaseIndex) = phiNew(_speciesIndex)
                            fug(_speciesIndex, _phaseIndex) = _fugacities(_speciesIndex, _phaseIndex) * _x(_speciesIndex, _phaseIndex) * _P
                        Next
                    End If
                Next

                '
                ' Compare the fugacities against the last active phase
                '
                Dim lastActive As Integer = _nPhases - 1
                ' The scan assumes at least one phase is still active; with none, lastActive would
                ' drop below zero.
                Do While activeSet(lastActive) = 0
                    lastActive -= 1
                Loop

                ' Each other active phase is compared with the last active one, species by
                ' species. The flash converges when the largest absolute fugacity difference is
                ' below 1e-8 in the units of _P, and gives up after 2000 outer passes.
                For _phaseIndex = 0 To _nPhases - 2
                    For _speciesIndex = 0 To _nSpec - 1
                        If activeSet(_phaseIndex) = 1 Then
                            dif(_speciesIndex, _phaseIndex) = Math.Abs(fug(_speciesIndex, _phaseIndex) - fug(_speciesIndex, lastActive))
                        Else
                            dif(_speciesIndex, _phaseIndex) = 0.0
                        End If
                    Next
                Next

                If utils.Utils.getMaxValueInArray(dif) < 0.00000001 Then Exit Do

                outerCount += 1
                If outerCount > 2000 Then Throw New ExcessiveIterationException("Too many iterations of the outer loop multiphase flash calculation.")
            Loop

            '
            ' Keep only the active phases
            '
            _nPhases = activeSet.Sum()
            ' Inactive columns are dropped and the rest keep their order. For example, activeSet
            ' {1, 0, 1} leaves two phases built from old columns 0 and 2 and their fractions.
            Dim newX(_nSpec - 1, _nPhases - 1) As Double
            col = 0
            Dim newBetas(_nPhases - 1) As Double
            For _phaseIndex = 0 To activeSet.Length - 1
                If activeSet(_phaseIndex) = 1 Then
                    newBetas(col) = _beta(_phaseIndex)
                    For _speciesIndex = 0 To _nSpec - 1
                        newX(_speciesIndex, col) = _x(_speciesIndex, _phaseIndex)
                    Next
                    col += 1
                End If
            Next
            _x = newX
            _beta = newBetas
        End Sub

        Private Function checkPhaseIdentities() As Boolean
            '
            ' Determines the state of each phase, resolves two phases with the
            ' same gas state, and orders the phases as gas, aqueous, oil.
            '
            Dim i, j As Integer
            Dim phaseStates As New List(Of AbstractPhase.PhaseTypes)
            Dim gibbsValues As New List(Of Double)
            Dim changed As Boolean = False
            Dim uniqueStates() As AbstractPhase.PhaseTypes
            Dim orderedTypes() As AbstractPhase.PhaseTypes
            Dim phaseOrder As List(Of Integer)
            Dim newX(,) As Double

            For j = 0 To _nPhases - 1
                Dim column(_nSpec - 1) As Double
                For i = 0 To _nSpec - 1
                    column(i) = _x(i, j)
                Next
                Dim stateResult As Tuple(Of AbstractPhase.PhaseTypes, Double) = _eos.determinePhaseState(_T, _P, _species, column)
                phaseStates.Add(stateResult.Item1)
                gibbsValues.Add(stateResult.Item2)
            Next

            uniqueStates = phaseStates.Distinct().ToArray()

            If uniqueStates.Count < phaseStates.Count Then
                Dim gasStates As New List(Of AbstractPhase.PhaseTypes)
                Dim oilStates As New List(Of AbstractPhase.PhaseTypes)
                Dim gibbsList As New List(Of Double)
                i = 0
                Dim gasIndices As New List(Of Integer)
                Dim oilIndices As New List(Of Integer)
                For Each state As AbstractPhase.PhaseTypes In phaseStates
                    If state = AbstractPhase.PhaseTypes.Gas Then
                        gasIndices.Add(i)
                    ElseIf state = AbstractPhase.PhaseTypes.Oil Then
                        oilIndices.Add(i)
                    End If
                    i += 1
                Next

                If gasIndices.Count = 2 And oilIndices.Count = 0 Then
                    Dim gasGibbs As New List(Of Double)
                    For Each index As Integer In gasIndices
                        gasGibbs.Add(gibbsValues(index))
                    Next
                    phaseStates(gibbsValues.IndexOf(gasGibbs.Max())) = AbstractPhase.PhaseTypes.Gas
                    phaseStates(gibbsValues.IndexOf(gasGibbs.Min())) = AbstractPhase.PhaseTypes.Oil
                End If
            End If

            orderedTypes = New AbstractPhase.PhaseTypes() {AbstractPhase.PhaseTypes.Gas, AbstractPhase.PhaseTypes.Aqueous, AbstractPhase.PhaseTypes.Oil}
            phaseOrder = New List(Of Integer)
            j = 0
            For Each phaseType As AbstractPhase.PhaseTypes In orderedTypes
                If phaseStates.Contains(phaseType) Then
                    phaseOrder.Add(phaseStates.IndexOf(phaseType))
                    _phaseTypes(j) = phaseType
                    j += 1
                End If
            Next

            newX = New Double(_nSpec - 1, _nPhases - 1) {}
            j = 0
            For Each index As Integer In phaseOrder
                For i = 0 To _nSpec - 1
                    newX(i, j) = _x(i, index)
                Next
                j += 1
            Next
            _x = newX

            _refPhase = _nPhases - 1
            For i = 0 To _nSpec - 1
                For j = 0 To _nPhases - 1
                    _K(i, j) = _x(i, j) / _x(i, _refPhase)
                Next
            Next

            Return changed
        End Function

        ''' <summary>
        ''' Tangent plane distance stability test. It returns (True, Nothing) when no trial phase
        ''' brings the distance below -1e-10, otherwise (False, K) with K = trial composition / feed
        ''' for the trial with the lowest distance. Columns of Kcomp define trivial solutions to
        ''' reject, and W_guess, keyed by species object, replaces the first initial guess. Apart
        ''' from _eos obtained through verifyEOS, it reads no field.
        ''' </summary>
        Public Function testPhaseStability(ByVal T As Double, ByVal P As Double, ByVal spec() As VolatileSpecies, ByVal specMoleFracs() As Double, Optional ByVal Kcomp(,) As Double = Nothing, Optional ByVal W_guess As Dictionary(Of VolatileSpecies, Double) = Nothing) As Tuple(Of Boolean, Double())
            '
            ' Tangent plane distance stability test of a phase with the given
            ' composition, using successive substitution from several initial
            ' guesses.  Returns whether the phase is stable and, if not, the
            ' K values of the most unstable trial phase.
            '
            Dim specList As List(Of VolatileSpecies) = spec.ToList()
            Dim nspec As Integer = specList.Count
            Dim z As Double() = specMoleFracs
            Dim hasWater As Boolean = False
            Dim waterIdx As Integer = -1
            Dim feedState As AbstractPhase.PhaseTypes
            Dim lnPhiFeed As Double()
            Dim i, k, m As Integer
            Dim d, zFeed, W As Double()
            Dim trivialGuesses As List(Of Double())
            Dim waterRich As Boolean
            Dim wilsonK As Double()
            Dim nGuess As Integer
            Dim guessFactors(,) As Double
            Dim dominantFrac, convTol, tpdTol, trivialTol As Double
            Dim statusList As List(Of String)
            Dim lnPhiTrial As Double()
            Dim isStable As Boolean
            Dim minTpd As Double
            Dim bestK As Double()
            Dim unstableKs As List(Of Double())

            ' Water is located by name so the water-rich check and the aqueous guess know its
            ' position; without water, waterIdx stays -1.
            For Each s As VolatileSpecies In specList
                If s.Name = ThermoNameList.CHEM_WATER Then
                    hasWater = True
                    waterIdx = specList.IndexOf(s)
                    Exit For
                End If
            Next

            verifyEOS()
            feedState = _eos.determinePhaseState(T, P, spec, z).Item1
            lnPhiFeed = _eos.calcLnFugacityCoefficients(T, P, spec, z, feedState, Double.NaN, True)

            ' d_i = ln z_i + ln phi_i(z) is the tangent plane reference at the feed. A zero feed
            ' fraction gives ln 0 = -Infinity here, and the guesses that divide by z then produce
            ' 0 * Infinity = NaN, which stops the test with an exception.
            d = New Double(nspec - 1) {}
            zFeed = specMoleFracs
            For i = 0 To nspec - 1
                d(i) = Math.Log(zFeed(i)) + lnPhiFeed(i)
            Next

            W = New Double(nspec - 1) {}

            '
            ' Trivial solutions
            '
            If Kcomp Is Nothing Then
                ' Without Kcomp, a single column of ones is used, so the feed itself is the only
                ' trivial solution.
                Kcomp = utils.Utils.Zeros(spec.Length, 1)
                For i = 0 To nspec - 1
                    Kcomp(i, 0) = 1.0
                Next
            End If

            trivialGuesses = New List(Of Double())
            waterRich = False
            ' Each Kcomp column gives a trivial trial composition K*z. If any of them is more than
            ' 0.92 water, the feed is treated as water-rich and the aqueous-solubility guess below
            ' is skipped.
            For k = 0 To Kcomp.GetLength(1) - 1
                Dim trivial(nspec - 1) As Double
                For i = 0 To nspec - 1
                    trivial(i) = Kcomp(i, k) * zFeed(i)
                Next
                trivialGuesses.Add(trivial)
                If hasWater Then
                    If trivial(waterIdx) > 0.92 Then waterRich = True
                End If
            Next

            '
            ' Wilson K values
            '
            wilsonK = New Double(nspec - 1) {}
            i = 0
            For Each s As VolatileSpecies In specList
                ' Wilson correlation K = Pc/P * exp(5.37*(1 + omega)*(1 - Tc/T)), which needs Pc,
                ' Tc and omega for every species.
                wilsonK(i) = s.Pc / P * Math.Exp(5.37 * (1.0 + s.Omega) * (1.0 - s.Tc / T))
                i += 1
            Next

            '
            ' Initial guesses for the trial phase
            '
            nGuess = nspec + 4
            ' Guesses 0 to 3 multiply z by K, 1/K, K^(1/3) and K^(-1/3). The remaining nspec
            ' guesses each make one species dominant: species k gets 0.9 and the others share 0.1,
            ' so with three species the trial W is 0.9 for k and 0.05 for each of the other two.
            guessFactors = New Double(nspec - 1, nGuess - 1) {}
            For i = 0 To nspec - 1
                guessFactors(i, 0) = wilsonK(i)
                guessFactors(i, 1) = 1.0 / wilsonK(i)
                guessFactors(i, 2) = wilsonK(i) ^ (1.0 / 3.0)
                guessFactors(i, 3) = wilsonK(i) ^ (-1.0 / 3.0)
            Next

            dominantFrac = 0.9
            For k = 0 To nspec - 1
                For i = 0 To nspec - 1
                    If i = k Then
                        guessFactors(i, k + 4) = dominantFrac / z(i)
                    Else
                        guessFactors(i, k + 4) = (1.0 - dominantFrac) / (nspec - 1) / z(i)
                    End If
                Next
            Next

            '
            ' Aqueous guess based on the hydrocarbon solubilities in water
            '
            If hasWater And Not waterRich Then
                ' Adds one guess for an aqueous phase: each non-water species gets a solubility
                ' exp(-3.9069 - 1.51894*nC), and water takes the remainder of one. nC is the
                ' species' carbon count, or (MW - 2.02)/14.03 when that is missing, so MW 44.1
                ' gives about 3.0.
                nGuess += 1
                ReDim Preserve guessFactors(nspec - 1, nGuess - 1)
                Dim aqGuess(nspec - 1) As Double
                Dim carbon As utils.Element = utils.PeriodicTable.getElement("C")
                i = 0
                For Each s As VolatileSpecies In specList
                    If s.Name = "Water" Then
                        i += 1
                    Else
                        Dim nCarbon As Double = Double.NaN
                        If s.ElementalComposition IsNot Nothing Then
                            If s.ElementalComposition.ContainsKey(carbon) Then nCarbon = s.ElementalComposition(carbon)
                        End If
                        If Double.IsNaN(nCarbon) Then nCarbon = (s.MW - 2.02) / 14.03
                        Dim solubility As Double = Math.Exp(-3.9069 - 1.51894 * nCarbon)
                        aqGuess(i) = solubility
                        i += 1
                    End If
                Next
                aqGuess(waterIdx) = 1.0 - aqGuess.Sum()
                For i = 0 To nspec - 1
                    guessFactors(i, nGuess - 1) = aqGuess(i) / z(i)
                Next
            End If

            ' convTol bounds the squared change of W between passes, tpdTol is the level below
            ' which a tangent plane distance counts as negative, and trivialTol is the largest
            ' component gap that still counts as a trivial solution.
            convTol = 0.000000000001
            tpdTol = -0.0000000001
            trivialTol = 0.0001
            statusList = New List(Of String)
            lnPhiTrial = New Double(nspec - 1) {}
            isStable = True
            minTpd = 999999.0
            bestK = Nothing
            unstableKs = New List(Of Double())

            ' Each guess runs its own successive substitution until it converges or reaches a
            ' trivial solution; only converged, non-trivial runs can mark the phase unstable.
            For m = 0 To nGuess - 1
                ' A supplied W_guess replaces only the first Wilson-based guess, and a species
                ' missing from the dictionary makes the lookup throw.
                If m = 0 And W_guess IsNot Nothing Then
                    For i = 0 To nspec - 1
                        W(i) = W_guess(specList(i))
                    Next
                Else
                    For i = 0 To nspec - 1
                        W(i) = z(i) * guessFactors(i, m)
                    Next
                End If

                Dim iter As Integer = 0
                Dim initialSum As Double = W.Sum()
                Dim Wold(nspec - 1) As Double
                Dim converged As Boolean = False
                Dim isTrivial As Boolean = False

                Do While Not converged
                    iter += 1
                    ' Each guess may take up to 5000 substitution passes, and a NaN anywhere in W
                    ' aborts the whole test.
                    If iter > 5000 Then Throw New ExcessiveIterationException("Too many iterations in phase stability test.")

                    For Each wVal As Double In W
                        If Double.IsNaN(wVal) Then Throw New Exception("NaN value in phase stability calculation")
                    Next

                    Dim trialX(nspec - 1) As Double
                    Dim sumW As Double = W.Sum()
                    For i = 0 To nspec - 1
                        trialX(i) = W(i) / sumW
                    Next

                    Dim trialState As AbstractPhase.PhaseTypes = _eos.determinePhaseState(T, P, spec, trialX).Item1
                    lnPhiTrial = _eos.calcLnFugacityCoefficients(T, P, spec, trialX, trialState, Double.NaN, False)

                    Wold = CType(W.Clone(), Double())
                    For i = 0 To nspec - 1
                        ' Substitution step ln W_i = d_i - ln phi_i(trial), with phi evaluated at
                        ' the normalised trial composition in its EOS-chosen state.
                        W(i) = Math.Exp(d(i) - lnPhiTrial(i))
                    Next

                    '
                    ' Check for convergence to a trivial solution
                    '
                    Dim minDiff As Double = Double.MaxValue
                    ' W is compared with every trivial composition before the substitution change
                    ' is tested. A largest component gap below 1e-4 ends this guess without a
                    ' tangent plane evaluation.
                    For Each trivialW As Double() In trivialGuesses
                        Dim diff(nspec - 1) As Double
                        For i = 0 To nspec - 1
                            diff(i) = Math.Abs(W(i) - trivialW(i))
                        Next
                        If diff.Max() < trivialTol Then
                            isTrivial = True
                            statusList.Add("Trivial")
                            converged = True
                        End If
                    Next

                    Dim sumSq As Double = 0.0
                    For i = 0 To nspec - 1
                        sumSq += (W(i) - Wold(i)) ^ 2
                    Next

                    If sumSq < convTol And Not isTrivial Then
                        converged = True
                        Dim status As String = "Converged - "
                        '
                        ' Tangent plane distance
                        '
                        Dim tpd As Double = 1.0
                        ' Modified tangent plane distance tm = 1 + sum W_i*(ln W_i + ln phi_i -
                        ' d_i - 1). At a stationary point it is negative only if a phase of that
                        ' composition lowers the Gibbs energy of the mixture.
                        For i = 0 To nspec - 1
                            tpd += W(i) * (lnPhiTrial(i) + Math.Log(W(i)) - d(i) - 1.0)
                        Next
                        ' Only the most negative distance across all guesses sets bestK, computed
                        ' as trial mole fraction divided by feed fraction.
                        If tpd < tpdTol Then
                            isStable = False
                            If tpd < minTpd Then
                                minTpd = tpd
                                bestK = New Double(nspec - 1) {}
                                For i = 0 To nspec - 1
                                    bestK(i) = trialX(i) / zFeed(i)
                                Next
                                unstableKs.Add(bestK)
                            End If
                            status &= "Unstable"
                        Else
                            status &= "Stable"
                        End If
                        statusList.Add(status)
                    End If
                Loop
            Next

            ' bestK is Nothing exactly when isStable is True.
            Return New Tuple(Of Boolean, Double())(isStable, bestK)
        End Function

        ''' <summary>
        ''' The first EOS found is cached in _eos and never looked up again by this instance. If the
        ''' model's EOS does not implement IFlashEOS, every flash and stability test fails here.
        ''' </summary>
        Private Sub verifyEOS()
            If _eos Is Nothing Then
                Dim eos As IFlashEOS = TryCast(ThermoModel.getEOS(), IFlashEOS)
                If eos Is Nothing Then Throw New Exception("Thermodynamic model does not implement IFlashEOS")
                _eos = eos
            End If
        End Sub

        ''' <summary>
        ''' Sum the values of an array of type Double.
        ''' </summary>
        ''' <param name="arr">Array of values of Type Double</param>
        ''' <returns>Sum of all values in the array</returns>
        ''' <remarks></remarks>
        Private Function SumArray_all(ByVal arr(,) As Double) As Double
            Dim temp As Double = 0.0
            Dim i As Integer = 0, j As Integer = 0
            For i = 0 To arr.GetUpperBound(0)
                For j = 0 To arr.GetUpperBound(1)
                    temp += arr(i, j)
                Next
            Next
            Return temp
        End Function
        Private Function SumArray(ByVal arr() As Double) As Double
            Dim temp As Double = 0.0
            Dim i As Integer
            For i = 0 To arr.GetUpperBound(0)
                temp += arr(i)
            Next
            Return temp
        End Function

    End Class
End Namespace
