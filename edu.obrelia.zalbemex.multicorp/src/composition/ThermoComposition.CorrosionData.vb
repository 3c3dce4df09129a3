' Supplies the non-ideal thermodynamic data that the corrosion and scaling calculations of
' ThermoComposition read, falling back to the base CompositionModel wherever the ideal model or a
' non-Pitzer activity model is selected. Equilibrium constants are built as stoichiometry
' dictionaries that are passed to an equilibrium-constant routine, and ion activities are read
' from the shared _activities table. identifySpecies fills mNameIndex and mSpecSize, and these
' must be current before generateDiffCoefMx or generateDataStringForSpecs runs, because both place
' species by those 1-based indices. doScalingCalcs stores the saturation levels and their log10
' indices for several minerals as model parameters.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.multicorp.thermo
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.modeling.globalresources
Namespace composition
    Partial Public Class ThermoComposition
        Inherits CompositionModel
        Implements GeometryTypeListener, FlowTypeChangeListener, IResultsModel, ArtificialLiftListener, GeometryPointsTableListener

        ''' <summary>
        ''' In the non-ideal branch, the base constant for CO2(aq) + H2O -&gt; HCO3- + H+ is scaled
        ''' by (water activity + 1/K_hy). Example: K = 1e-6, water activity 1 and getK_CO2_hy() =
        ''' 0.002 give 1e-6 * (1 + 500) = 5.01e-4. _activities must already hold water.
        ''' </summary>
        Public Overrides Function getK_CO2_ca() As Double
            If usingIdealModel() Then
                Return MyBase.getK_CO2_ca()
            Else
                Dim co2 As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_CO2)
                Dim water As VolatileSpecies = getAqVolSpecByName(ThermoNameList.CHEM_WATER)
                Dim hIon As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_HYDROGEN_ION)
                Dim hco3Ion As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_BICARBONATE_ION)
                ' In each reaction dictionary, reactants carry -1 and products +1, so the
                ' dictionary itself encodes the reaction direction for calcEquilibriumConst.
                Dim products As New Dictionary(Of Chemical, Double)
                products.Add(co2, -1)
                products.Add(water, -1)
                products.Add(hco3Ion, 1)
                products.Add(hIon, 1)
                Dim K As Double = calcEquilibriumConst(products)
                Dim waterActivity As Double = _activities(ThermoNameList.CHEM_WATER)
                Dim kHy As Double = getK_CO2_hy()
                Dim result As Double = K * (waterActivity + 1 / kHy)
                Return result
            End If
        End Function
        ''' <summary>
        ''' Gives the equilibrium constant of HCO3- -&gt; CO3-- + H+ with no activity correction,
        ''' unlike getK_CO2_ca.
        ''' </summary>
        Public Overrides Function getK_CO2_bi() As Double
            If usingIdealModel() Then
                Return MyBase.getK_CO2_bi()
            Else
                Dim hIon As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_HYDROGEN_ION)
                Dim hco3Ion As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_BICARBONATE_ION)
                Dim co3Ion As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_CARBONATE_ION)
                Dim products As New Dictionary(Of Chemical, Double)
                products.Add(hco3Ion, -1)
                products.Add(co3Ion, 1)
                products.Add(hIon, 1)
                Dim K As Double = calcEquilibriumConst(products)
                Return K
            End If
        End Function
        ''' <summary>
        ''' Gives the constant for moving H2S from its volatile form, the reactant, into its aqueous
        ''' form, the product. One name is looked up in both the volatile and the aqueous tables.
        ''' </summary>
        Protected Overrides Function getK_H2S_sol() As Double
            If usingIdealModel() Then
                Return MyBase.getK_H2S_sol()
            Else
                Dim h2sGas As VolatileSpecies = getAqVolSpecByName(ThermoNameList.CHEM_H2S)
                Dim h2sAq As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_H2S)
                Dim products As New Dictionary(Of Chemical, Double)
                products.Add(h2sGas, -1)
                products.Add(h2sAq, 1)
                Return calcEquilibriumConst(products)
            End If
        End Function
        ''' <summary>
        ''' Gives the constant for the first dissociation, H2S(aq) -&gt; HS- + H+.
        ''' </summary>
        Protected Overrides Function getK_H2S_hs() As Double
            If usingIdealModel() Then
                Return MyBase.getK_H2S_hs()
            Else
                Dim h2sAq As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_H2S)
                Dim hsIon As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_BISULFIDE_ION)
                Dim hIon As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_HYDROGEN_ION)
                Dim products As New Dictionary(Of Chemical, Double)
                products.Add(h2sAq, -1)
                products.Add(hsIon, 1)
                products.Add(hIon, 1)
                Return calcEquilibriumConst(products)
            End If
        End Function
        ''' <summary>
        ''' Gives the constant for the second dissociation, HS- -&gt; H+ + S--.
        ''' </summary>
        Protected Overrides Function getK_H2S_hsa() As Double
            If usingIdealModel() Then
                Return MyBase.getK_H2S_hsa()
            Else
                Dim sIon As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_SULFIDE_ION)
                Dim hsIon As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_BISULFIDE_ION)
                Dim hIon As AqueousSpecies = getAqSpecByName(ThermoNameList.CHEM_HYDROGEN_ION)
                Dim products As New Dictionary(Of Chemical, Double)
                products.Add(hsIon, -1)
                products.Add(hIon, 1)
                products.Add(sIon, 1)
                Return calcEquilibriumConst(products)
            End If
        End Function
        ''' <summary>
        ''' Returns one diffusion coefficient per active species, ordered by mNameIndex: slot
        ''' mNameIndex(i) - 1 holds species i. It relies on identifySpecies having run, so that
        ''' mSpecSize and mNameIndex agree. Names are translated through getSpeciesNameMap for the
        ''' transport calculation, and the results are then read back by the translated name.
        ''' </summary>
        Public Overrides Function generateDiffCoefMx() As Double()
            If usingIdealModel() Then Return MyBase.generateDiffCoefMx()

            Dim Aqphase As AqueousPhase = Fluid.AqPhase
            Dim Temp As Double = Fluid.Temperature
            Dim Press As Double = Fluid.Pressure
            Dim Names(mSpecSize - 1) As String
            Dim oldNames(mSpecSize - 1) As String
            Dim listNames As Dictionary(Of String, String) = getSpeciesNameMap()
            ' Example: mNameIndex = {0, 1, 0, 2} puts WATER_SPECS_LIST(1) in slot 0 and
            ' WATER_SPECS_LIST(3) in slot 1. Species with index 0 are left out.
            For i As Integer = 0 To NameList.WATER_SPECS_LIST.Length - 1
                Dim hasThisCompound As Boolean = Me.mNameIndex(i) > 0
                If hasThisCompound Then
                    Dim newName As String = NameList.WATER_SPECS_LIST(i)
                    ' If the map has no entry for the name, this throws KeyNotFoundException to the
                    ' caller.
                    Dim oldName As String = listNames(newName)
                    Names(Me.mNameIndex(i) - 1) = newName
                    oldNames(Me.mNameIndex(i) - 1) = oldName

                End If
            Next
            Dim tdc As Dictionary(Of String, Double) = TransportProperties.calcAqueousDiffusionCoefficients(Temp, Press, Aqphase, Nothing, oldNames)
            Dim diffCoef(mSpecSize - 1) As Double

            ' Reordering by oldNames makes the output order follow mNameIndex, whatever order the
            ' transport routine's dictionary uses.
            For i As Integer = 0 To mSpecSize - 1
                diffCoef(i) = tdc(oldNames(i))
            Next
            Return diffCoef
        End Function

        'Things like species, concentration, Deffusion coeffective, stoichionetric coeffs gets written
        Protected Overrides Function generateDataStringForSpecs() As String
            'dense flow is generally a nice model until the well header. It returns the coefficient from laminar conditions. This is very low.
            'Bottom line.  If the corrosion is solved with dense CO2 layer, don't include activity coefficients.
            Dim suppressDenseLayerCorrection As Boolean = DataController.getAllSettings().getParameter(NameList.CORROSION_MODEL).getStringValue() = NameList.LEGACY_CORROSION_MODEL
            ' The flow model's name and its water-layer regime together decide whether activity
            ' coefficients are written.
            Dim flowModel As AbstractModel = mCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL)
            ' Activity coefficients are dropped when the settings select the legacy corrosion
            ' model, or when the flow model is dense CO2/water flow with a "Laminar" water layer.
            ' The header and every row then both leave out that column.
            If Not suppressDenseLayerCorrection AndAlso flowModel.ModelName = NameList.MODEL_NAME_DENSE_CO2_WATER_FLOW AndAlso flowModel.getParameter(NameList.WATER_LAYER_FLOW_REGIME).getStringValue() = "Laminar" Then
                suppressDenseLayerCorrection = True
            End If

            ' The optional header text must match the per-row condition below, so that the column
            ' counts stay aligned.
            Dim optionalHeader As String = If(suppressDenseLayerCorrection, "", "activity coefficients, ")
            Dim dataStringForSpecs As String = NameList.CASE_FILE_COMMENTS_STARTER + "Species, specification" + vbNewLine _
                            + NameList.CASE_FILE_COMMENTS_STARTER + String.Format("Species name, charge, concentration, diffusion coefficients, {0}stoichiometric coefficients", optionalHeader) + vbNewLine
            ' Computed once before the loop, and indexed per species by mNameIndex(i) - 1.
            Dim diffCoef() As Double = generateDiffCoefMx()
            For i As Integer = 0 To Me.mNameIndex.Length - 1
                ' Species that identifySpecies excluded (index 0) never produce a row.
                If Me.mNameIndex(i) <= 0 Then Continue For
                Dim speciesName As String = NameList.WATER_SPECS_LIST(i)
                ' Fe2+ always gets a row, even when its parameter is zero. Other included species
                ' need a nonzero parameter value. This matches identifySpecies, which indexes Fe2+
                ' even at zero concentration.
                If speciesName.Equals(NameList.WATER_SPEC_FE2) Or Me.getParameter(speciesName).getDoubleValue <> 0 Then
                    dataStringForSpecs += NameList.WATER_SPECS_LIST(i) & "," _
                        & WaterSpecs.getWaterSpecCharge(NameList.WATER_SPECS_LIST(i)).ToString & "," _
                        & MyBase.getWaterSpeciesConcinMpL(NameList.WATER_SPECS_LIST(i)).ToString(AbstractModel.caseFileNumberFormat)

                    '        'write diffusion coefficients
                    '        'species are ordered randomly. assume that aqSpecInd(i) = j
                    '        'then, we're going to have to find cooresponding diffusion coefficient of the ith species of mNameIndex, that is j.  j-1 posistion is the jth species
                    '        'specified by aqSpecInd.
                    dataStringForSpecs += "," + diffCoef(mNameIndex(i) - 1).ToString(AbstractModel.caseFileNumberFormat)
                    ' Must use the same flag as the header, or the stoichiometric columns would
                    ' shift by one.
                    If Not suppressDenseLayerCorrection Then
                        '            'write activity coeffs
                        dataStringForSpecs += "," + MyBase.getWaterSpeciesActivityCoeffs(NameList.WATER_SPECS_LIST(i)).ToString(AbstractModel.caseFileNumberFormat)
                    End If
                    ' One trailing column per reaction in mReactions, holding this species'
                    ' stoichiometric coefficient in that reaction.
                    For reactionInd As Integer = 0 To mReactions.Count - 1
                        dataStringForSpecs += "," _
                                        & mReactions(reactionInd).getColInStoichMx(NameList.WATER_SPECS_LIST(i)).ToString(AbstractModel.caseFileNumberFormat)
                    Next
                    dataStringForSpecs += vbNewLine

                End If
            Next
            Return dataStringForSpecs
        End Function

        ''' <summary>
        ''' Rebuilds mNameIndex from scratch and gives each included species a consecutive 1-based
        ''' index in WATER_SPECS_LIST order. Ca, Ba, K, Mg, NH4 and Sr are always skipped, and SO4
        ''' is skipped only when the aggression level is 0 or less. A species is included if its
        ''' concentration is positive; Fe2+ is also included at exactly zero. Example: list order
        ''' Fe2, X, Ca, SO4 with concentrations 0, 5, 3, 2 and aggression level 1 gives indices 1,
        ''' 2, 0, 3 and mSpecSize 3.
        ''' </summary>
        Public Overrides Function identifySpecies() As Integer()
            Dim Ind As Integer = 0

            Dim FeInd As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_FE2)
            Dim CaInd As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_CA2)
            Dim BaInd As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_BA)
            Dim KInd As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_K)
            Dim SO4Ind As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_SO4)
            Dim MgInd As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_Mg)
            Dim SRind As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_SR)
            Dim O2Ind As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_O2)
            Dim NH4Ind As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_NH4)
            Dim aggLevel As Integer = Me.getParameter(NameList.AGGRESSION_LEVEL).getIntegerValue()
            'If NA's are zero then drop them from the rest of the correlations.
            For i As Integer = 0 To NameList.WATER_SPECS_LIST.Length - 1
                ' Reset first so that species excluded on this call don't keep a stale index from
                ' an earlier call.
                mNameIndex(i) = 0
                If aggLevel > 0 Then
                    If i = CaInd Or i = BaInd Or i = KInd Or i = MgInd Or i = NH4Ind Or i = SRind Then Continue For
                Else
                    If i = CaInd Or i = BaInd Or i = KInd Or i = SO4Ind Or i = MgInd Or i = NH4Ind Or i = SRind Then Continue For
                End If

                'this one include H2S, if there is no H2S, Fe2+ must be zero too.
                If mTempSpeciesConcentration(i) > 0 Or (mTempSpeciesConcentration(i) = 0 And i = FeInd) Then
                    ' Ind is the running count of included species, and after the loop it becomes
                    ' mSpecSize.
                    Ind += 1
                    mNameIndex(i) = Ind
                End If
            Next
            Dim x As Integer = mNameIndex(SO4Ind)
            Me.mSpecSize = Ind
            Trace.WriteLine("The species' index was created successfully.")
            Return mNameIndex
        End Function
        ''' <summary>
        ''' Maps settings to a numeric corrosion type. Under IsWELLCORP, only the aggression level
        ''' matters: above 0 gives 4, otherwise 1. Otherwise the case's CORROSION_TYPE is used: 1
        ''' gives 1, 3 gives 2, and 5 uses the aggression-level rule. Any other value returns the
        ''' default 0.
        ''' </summary>
        Public Overrides Function getCorrosionType() As Double
            Dim corType As Double
            If IsWELLCORP Then ' Well-Corp
                Dim aggLevel As Integer = getParameter(NameList.AGGRESSION_LEVEL).getIntegerValue()
                If aggLevel > 0 Then 'general  corrosion, mass transfor controled.
                    corType = 4
                Else
                    corType = 1
                End If
            Else
                'check corrosion type
                Dim C As Integer = getCorrosionCase().getParameter(NameList.CORROSION_TYPE).getIntegerValue()
                If C = 1 Then
                    corType = 1   'general  corrosion, mass transfor controled.
                ElseIf C = 3 Then
                    corType = 2   'uniform, CO2 corrosion
                ElseIf C = 5 Then
                    Dim aggLevel As Integer = getParameter(NameList.AGGRESSION_LEVEL).getIntegerValue()
                    If aggLevel > 0 Then 'general  corrosion, mass transfor controled.
                        corType = 4
                    Else
                        corType = 1
                    End If
                End If
            End If
            Return corType
        End Function
#Region "scaling"
        'feco3 scaling: scaling level, used by Pitzer model
        Public Overloads Sub doScalingCalcs()
            'Note: we should consider proper calculation when there's two liquidphases
            'SrSO4(С), CaSO4(c), CaCO3(calcite), SrCO3(c), BaCO3, FeCO3

            If Fluid Is Nothing Then Throw New Exception("Fluid must be created before calculating scaling.")
            ' Each block stores the saturation level and then its log10 as the scaling index, so
            ' 100 gives 2 and 0.1 gives -1. A level of 0 or less, including the 0 returned when an
            ' ion is missing, stores NaN instead of taking a log that is undefined there.
            Dim scalingValue As Double = getFeCO3SaturationLevel()
            Me.getParameter(NameList.FECO3_SATURATION_LEVEL).setValue(scalingValue)
            If (scalingValue > 0) Then : Me.getParameter(NameList.FECO3_SCALING_INDEX).setValue(System.Math.Log10(scalingValue))
            Else : Me.getParameter(NameList.FECO3_SCALING_INDEX).setValue(Double.NaN)
            End If

            scalingValue = getCaCO3SaturationLevel()
            getParameter(NameList.CACO3_SATURATION_LEVEL).setValue(scalingValue)
            If (scalingValue > 0) Then : Me.getParameter(NameList.CACO3_SCALING_INDEX).setValue(System.Math.Log10(scalingValue))

            Else : Me.getParameter(NameList.CACO3_SCALING_INDEX).setValue(Double.NaN)
            End If

            scalingValue = getMgCO3SaturationLevel()
            getParameter(NameList.MGCO3_SATURATION_LEVEL).setValue(scalingValue)
            If (scalingValue > 0) Then : Me.getParameter(NameList.MGCO3_SCALING_INDEX).setValue(System.Math.Log10(scalingValue))
            Else : Me.getParameter(NameList.MGCO3_SCALING_INDEX).setValue(Double.NaN)
            End If

            scalingValue = getCaSO4SaturationLevel()
            getParameter(NameList.CASO4_SATURATION_LEVEL).setValue(scalingValue)
            If (scalingValue > 0) Then : Me.getParameter(NameList.CASO4_SCALING_INDEX).setValue(System.Math.Log10(scalingValue))
            Else : Me.getParameter(NameList.CASO4_SCALING_INDEX).setValue(Double.NaN)
            End If

            scalingValue = getBaSO4SaturationLevel()
            getParameter(NameList.BASO4_SATURATION_LEVEL).setValue(scalingValue)
            If (scalingValue > 0) Then : Me.getParameter(NameList.BASO4_SCALING_INDEX).setValue(System.Math.Log10(scalingValue))
            Else : Me.getParameter(NameList.BASO4_SCALING_INDEX).setValue(Double.NaN)
            End If

            scalingValue = getFeSSaturationLevel()
            getParameter(NameList.FES_SATURATION_LEVEL).setValue(scalingValue)
            If (scalingValue > 0) Then : Me.getParameter(NameList.FES_SCALING_INDEX).setValue(System.Math.Log10(scalingValue))
            Else : Me.getParameter(NameList.FES_SCALING_INDEX).setValue(Double.NaN)
            End If

        End Sub
        ''' <summary>
        ''' Calcite is computed here only under the Pitzer activity model, and any other model
        ''' defers to the base class. The result is the ion activity product divided by K for
        ''' calcite -&gt; Ca2+ + CO3--. Example: a_Ca = 1e-3, a_CO3 = 1e-5 and K = 1e-9 give 10, a
        ''' scaling index of 1.
        ''' </summary>
        Protected Overrides Function getCaCO3SaturationLevel() As Double
            If _actCoeffModel = ActCoeffModels.Pitzer Then
                Dim ca2Ion As AqueousSpecies = Fluid.AqPhase.getSpeciesByName(ThermoNameList.CHEM_CALCIUM_ION)
                Dim co3Ion As AqueousSpecies = Fluid.AqPhase.getSpeciesByName(ThermoNameList.CHEM_CARBONATE_ION)
                'calcite.
                If ca2Ion Is Nothing Or co3Ion Is Nothing Then Return 0
                Dim feco3 As SinglePhaseMineral = SinglePhaseMineral.getMineralByName(ThermoNameList.CHEM_CALCITE)
                Dim products As New Dictionary(Of Chemical, Double)
                products.Add(feco3, -1)
                products.Add(ca2Ion, 1)
                products.Add(co3Ion, 1)

                ' K is evaluated at the fluid's current temperature and pressure.
                Dim K As Double = ChemicalReaction.calcEquilibriumConstant(Fluid.Temperature, Fluid.Pressure, products)
                ' These activity lookups need _activities to hold both ions already.
                Dim caActivity As Double = _activities(ThermoNameList.CHEM_CALCIUM_ION)
                Dim co3Activity As Double = _activities(ThermoNameList.CHEM_CARBONATE_ION)
                Return caActivity * co3Activity / K
            Else
                Return MyBase.getCaCO3SaturationLevel()
            End If
        End Function
        ''' <summary>
        ''' Unlike the calcite check, this runs the same way under every activity model. It gives
        ''' a_Mg * a_CO3 / K for magnesite -&gt; Mg2+ + CO3--, or 0 if either ion is absent.
        ''' </summary>
        Protected Function getMgCO3SaturationLevel() As Double
            Dim mg2Ion As AqueousSpecies = Fluid.AqPhase.getSpeciesByName(ThermoNameList.CHEM_MAGNESIUM_ION)
            Dim co3Ion As AqueousSpecies = Fluid.AqPhase.getSpeciesByName(ThermoNameList.CHEM_CARBONATE_ION)
            'extract the concentration of ion.
            If mg2Ion Is Nothing Or co3Ion Is Nothing Then Return 0
            Dim feco3 As SinglePhaseMineral = SinglePhaseMineral.getMineralByName(ThermoNameList.CHEM_MAGNESITE)
            Dim products As New Dictionary(Of Chemical, Double)
            products.Add(feco3, -1)
            products.Add(mg2Ion, 1)
            products.Add(co3Ion, 1)

            ' K comes from the fluid's current temperature and pressure, as in the other
            ' saturation methods.
            Dim K As Double = ChemicalReaction.calcEquilibriumConstant(Fluid.Temperature, Fluid.Pressure, products)
            Dim mgActivity As Double = _activities(ThermoNameList.CHEM_MAGNESIUM_ION)
            Dim co3Activity As Double = _activities(ThermoNameList.CHEM_CARBONATE_ION)


            Return mgActivity * co3Activity / K

        End Function
        ''' <summary>
        ''' Gives a_Ba * a_SO4 / K for barite -&gt; Ba2+ + SO4--, or 0 if either ion is absent from
        ''' the aqueous phase. It runs under every activity model.
        ''' </summary>
        Protected Function getBaSO4SaturationLevel() As Double
            Dim ba2Ion As AqueousSpecies = Fluid.AqPhase.getSpeciesByName(ThermoNameList.CHEM_BARIUM_ION)
            Dim so4Ion As AqueousSpecies = Fluid.AqPhase.getSpeciesByName(ThermoNameList.CHEM_SULFATE_ION)
            'extract the concentration of ion.
            If ba2Ion Is Nothing Or so4Ion Is Nothing Then Return 0
            Dim compound As SinglePhaseMineral = SinglePhaseMineral.getMineralByName(ThermoNameList.CHEM_BARITE)
            Dim products As New Dictionary(Of Chemical, Double)
            products.Add(compound, -1)
            products.Add(ba2Ion, 1)
            products.Add(so4Ion, 1)

            ' K is computed from the reaction dictionary at the fluid's temperature and pressure.
            ' _activities must already hold barium and sulfate.
            Dim K As Double = ChemicalReaction.calcEquilibriumConstant(Fluid.Temperature, Fluid.Pressure, products)
            Dim baActivity As Double = _activities(ThermoNameList.CHEM_BARIUM_ION)
            Dim so4Activity As Double = _activities(ThermoNameList.CHEM_SULFATE_ION)
            Return baActivity * so4Activity / K

        End Function
#End Region
    End Class
End Namespace
