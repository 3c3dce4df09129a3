Imports System.Reflection
Imports System.Xml.Serialization
Imports edu.obrelia.zalbemex.util.units

Public Class UnitsTests
    ''' <summary>
    ''' Runs once before this class's first test; factorList is filled only when empty, while
    ''' populateBases runs every time.
    ''' </summary>
    Shared Sub New()
        ' The program runs these once at start (DataController.setupUnitSystem); another test may have already.
        If UnitType.factorList.Count = 0 Then UnitType.setFactorList()
        UnitType.populateBases()
    End Sub

    <Fact>
    Public Sub ConvertsBetweenUnitsOfOneType()
        Assert.Equal(212.0, Unit.FAHRENHEIT.convertFrom(100.0, Unit.CELSIUS), 9)
        Assert.Equal(100.0, Unit.CELSIUS.convertFrom(212.0, Unit.FAHRENHEIT), 9)
        ' With True the value is treated as a difference, so a 10 C span is 18 F, with no 32
        ' offset added.
        Assert.Equal(18.0, Unit.FAHRENHEIT.convertFrom(10.0, Unit.CELSIUS, True), 9)
        Assert.Equal(12.0, Unit.INCH.convertFrom(1.0, Unit.FOOT), 9)
        Assert.Equal(1.0, Unit.MM_PER_YEAR.convertFrom(39.3700787401575, Unit.MIL_PER_YEAR), 9)
        Assert.Equal(1.01325, Unit.BAR.convertFrom(1.0, Unit.ATM), 9)
        Assert.Equal(2.0, Unit.ATM.convertFrom(2.0265, Unit.BAR), 9)
        ' Units of different types, length and pressure here, give NaN instead of throwing.
        Assert.True(Double.IsNaN(Unit.METER.convertFrom(1.0, Unit.BAR)))
    End Sub

    <Fact>
    Public Sub ConvertsGasContentToPartialPressureThroughTotalPressure()
        ' 50 mol% of 2 bar total is 1 bar, that is 14.5 psi.
        Assert.Equal(1.0, Unit.BAR.convertFrom(50.0, Unit.MOL_PERCENTAGE, 2.0), 9)
        ' The third argument is the total pressure in bar: 50 mol% of 2 bar is 1 bar, and that 1
        ' bar is then converted to the target unit.
        Assert.Equal(14.5, Unit.PSI.convertFrom(50.0, Unit.MOL_PERCENTAGE, 2.0), 9)
        Assert.Equal(1.0, Unit.BAR.convertFrom(0.5, Unit.MOL_FRAC, 2.0), 9)
        Assert.Equal(1.0, UnitType.PERCENT.convertTo(50.0, Unit.MOL_PERCENTAGE, Unit.BAR, 2.0), 9)
        Assert.Equal(50.0, Unit.MOL_PERCENTAGE.convertFrom(1.0, Unit.BAR, 2.0), 9)
    End Sub

    <Fact>
    Public Sub SelectsAndSavesAUnitSystem()
        ' Reflection points the private static settings path at a temp file so that saving leaves
        ' the real settings alone; the old value is kept and restored in Finally.
        Dim pathField As FieldInfo = GetType(UnitSystem).GetField("mSettingsFilePath", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim previousPath As Object = pathField.GetValue(Nothing)
        Dim previous As String = UnitSystem.SelectedUnitSystem.UnitSystemName
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "Settings")
        Dim file As String = Path.Combine(folder, "UnitSystem.xml")
        ' A GUID in the name keeps it from matching any existing unit system.
        Dim name As String = "test " & Guid.NewGuid().ToString()
        pathField.SetValue(Nothing, file)
        Try
            ' The new system copies the previously selected one, and the test expects it to become
            ' the selected system.
            UnitSystem.createNewSystem(previous, name)
            Dim created As UnitSystem = UnitSystem.SelectedUnitSystem
            Assert.Equal(name, created.UnitSystemName)
            Assert.Contains(Unit.MOL_PERCENTAGE, created.UnitSystemItems("ImpurityConcentration").AvalibleUnits)
            ' saveUnitSystem takes item names mapped to unit names, and the typed property must
            ' then return the same Unit instance.
            created.saveUnitSystem(New Dictionary(Of String, String) From {{"ImpurityConcentration", Unit.MOL_PERCENTAGE.getName}})
            Assert.Same(Unit.MOL_PERCENTAGE, created.ImpurityConcentration)

            Dim saved As UnitSystemData
            ' Reading the file back with XmlSerializer checks what was actually persisted: the
            ' last selected name and the item's unit name.
            Using reader As New StreamReader(file)
                saved = CType(New XmlSerializer(GetType(UnitSystemData)).Deserialize(reader), UnitSystemData)
            End Using
            Assert.Equal(name, saved.lastSelectedUnitSystem)
            Dim item = saved.UnitSystems.Single(Function(s) s.Name = name).UnitSystemItems.Single(Function(i) i.Name = "ImpurityConcentration")
            Assert.Equal(Unit.MOL_PERCENTAGE.getName, item.UnitName)
        Finally
            ' UnitSystem state is static and shared with other tests, so the test system is
            ' removed, and the selection and path are put back before the GUID parent folder is
            ' deleted.
            UnitSystem.UnitSystems.RemoveAll(Function(s) s.UnitSystemName = name)
            UnitSystem.setSelectedUnitSystem(previous)
            pathField.SetValue(Nothing, previousPath)
            Directory.Delete(Path.GetDirectoryName(folder), True)
        End Try
    End Sub
End Class
