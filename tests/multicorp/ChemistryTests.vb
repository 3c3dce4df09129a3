Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.composition
Imports edu.obrelia.zalbemex.multicorp.prototype
Imports edu.obrelia.zalbemex.multicorp.supercorp

Namespace multicorp
    <Collection("DataController")>
    Public Class ChemistryTests

        ''' <summary>
        ''' The chemistry has to be calculated before any concentration, constant or matrix is read
        ''' from it.
        ''' </summary>
        <Fact>
        Public Sub CompositionModelSolvesTheWaterAndBuildsTheEngineMatrices()
            ' CompositionModel, the known-pH chemistry (pH 5), in a BLC case.
            Dim chem As ChemistryModel = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC, chemistryOf:=AbstractCase.CorrosionType.Topcorp).getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)
            chem.doCalculation()

            ' 25 °C: Kw about 1e-14 (raised by the 2.5 % brine), and pH 5 with 1 bar CO2 gives
            ' [HCO3-] = Ka1·[H2CO3]/[H+].
            Assert.InRange(Math.Log10(chem.getK_water()), -14.0, -13.5)
            Dim co2 As Double = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_CO2)
            Assert.InRange(co2, 0.025, 0.04)
            Dim hco3 As Double = chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_HCO3)
            ' At pH 5, [H+] is 10^-5 mol/L. Dividing Ka1·[H2CO3] by 0.00001 therefore gives the
            ' expected bicarbonate, compared to 6 decimal places.
            Assert.Equal(chem.getK_CO2_ca() * chem.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_H2CO3) / 0.00001, hco3, 6)
            ' Charge balance closes with chloride or sodium.
            Assert.True(chem.IsCalculationDone)

            ' The stoichiometric matrix has one row for each reaction and one column for each of
            ' these species.
            Dim n As Integer = CInt(chem.NumOfSpecies)
            Dim stoich As Integer(,) = chem.generateStoichMx()
            Assert.Equal(chem.getNumberOfReactions(), stoich.GetLength(0))
            Assert.Equal(n, stoich.GetLength(1))
            Dim charges As Integer() = chem.generateChargesMx()
            ' The index from SpecNameIndex has 1 subtracted before it is used on the charges
            ' array, so it is treated as one-based. H+ has charge +1.
            Assert.Equal(1, charges(chem.SpecNameIndex(Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_H)) - 1))
            ' There are two rows of reaction rates.
            Assert.Equal(2, chem.generateRectionRatesMx().GetLength(0))
        End Sub

        <Fact>
        Public Sub SupercorpAndMicCompositionsGiveTheirEngineCorrosionTypes()
            Dim cc As AbstractCase = ModelingSetup.newCase(AbstractCase.CorrosionType.BLC)
            ' useChemistryOf clears the case's BLC chemistry and builds the Supercorp one in its
            ' place. Its corrosion type for the solver is 3.
            Dim super As SupercorpChemistry = ModelingSetup.useChemistryOf(cc, AbstractCase.CorrosionType.Supercorp)
            super.doCalculation()
            Assert.Equal(3.0, super.getCorrosionType())
            Assert.InRange(super.getParameter(NameList.PH).getDoubleValue(), 4.9, 5.1)
            Assert.True(super.getWaterSpeciesConcinMpL(NameList.WATER_SPEC_HCO3) > 0)

            ' No factory builds it: its prototype, set up for the case as the factory sets up the others.
            Dim mic As ChemistryModel = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_MICCOMPOSITION)
            mic.setCorrosionCase(cc)
            mic.setupParamsDependency()
            mic.doCalculation()
            Assert.Equal(4.0, mic.getCorrosionType())
            Assert.True(mic.IsCalculationDone)
        End Sub

        <Fact>
        Public Sub ChemistryModelBuiltForACaseIsTheCaseChemistry()
            Dim cc As AbstractCase = ModelingSetup.newCase()
            ' Constructing the model with the case is enough to register it as the case's
            ' chemistry, with no factory call.
            Dim chem As New CompositionModel(cc)
            Assert.Same(chem, cc.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL))
        End Sub

    End Class
End Namespace
