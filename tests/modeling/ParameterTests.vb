Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.prototype
Imports edu.obrelia.zalbemex.util.units

<Collection("DataController")>
Public Class ParameterTests

    <Fact>
    Public Sub AParameterFromTheDefaultsKeepsItsValueInTheBaseUnit()
        Dim t As Parameter = ModelingSetup.newCase().getParameter(NameList.TEMPERATURE)
        Assert.Equal(25.0, t.getDoubleValue(), 9)
        t.setValue(212.0, Unit.FAHRENHEIT, False)
        Assert.Equal(100.0, t.getDoubleValue(), 9)
        Assert.Equal(373.15, t.getModelValue(Unit.KELVIN), 9)
        ' The display unit comes from the selected unit system.
        Dim u As Unit = t.getUnitSystemUnit()
        Assert.Same(u, t.getCurrentUnit())
        Assert.Equal(u.convertFrom(100.0, Unit.CELSIUS), t.getModelValue(u), 9)
    End Sub

    <Fact>
    Public Sub HardLimitsRefuseAValueAndSoftLimitsWarn()
        Dim t As Parameter = ModelingSetup.newCase().getParameter(NameList.TEMPERATURE)
        Assert.Throws(Of OutOfHardLimitsException)(Sub() t.setValue(400.0, False))
        Assert.Equal(25.0, t.getDoubleValue(), 9)
        t.setValue(200.0, False)
        Assert.NotEqual("", t.getValidityAgainstSoftLimits(200.0, Unit.CELSIUS, True))
        Assert.Equal("", t.getValidityAgainstSoftLimits(60.0, Unit.CELSIUS, True))
        t.setValue(400.0, False, False)
        Assert.Equal(400.0, t.getDoubleValue(), 9)
        ' A value given in another unit is checked once converted: 500 °F is 260 °C, 20 °F is below 0 °C.
        t.setValue(500.0, Unit.FAHRENHEIT, False)
        Assert.Equal(260.0, t.getDoubleValue(), 9)
        Assert.Throws(Of OutOfHardLimitsException)(Sub() t.setValue(20.0, Unit.FAHRENHEIT, False))
    End Sub

    <Fact>
    Public Sub AnOptionParameterTakesItsOptionsFromTheNameList()
        ' The case's prototype as default.xml gives it, before the case factory narrows its options;
        ' of the flow types the case takes water flow (it refuses the others as not in this edition).
        ModelingSetup.init()
        Dim ft As OptionParameter = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_CORROSION_CASE).getParameter(NameList.FLOW_TYPE)
        Assert.Equal(NameList.FLOW_TYPE_OPTIONS, ft.getAllOptions())
        Assert.Equal(CInt(NameList.FlowTypes.No_Flow), ft.getIntegerValue())
        ft.setValue(NameList.FLOW_TYPE_OPTIONS(1), False)
        Assert.Equal(1, ft.getIntegerValue())
        ft.setOptionEnabled(2, False)
        Assert.Throws(Of MulticorpException)(Sub() ft.setValue(2, False))
        Assert.Equal(NameList.FLOW_TYPE_OPTIONS(1), ft.getStringValue())
    End Sub
End Class
