Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param

<Collection("DataController")>
Public Class SettingsTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so init runs before each one. After the first
    ''' call, init returns at once.
    ''' </summary>
    Public Sub New()
        ModelingSetup.init()
    End Sub

    <Fact>
    Public Sub FirstStartCopiesTheDefaultsAndValuesAreReadByName()
        ' With the user file deleted, loadSettings acts as on a first start and writes the
        ' defaults to USER_SETTINGS_PATH.
        File.Delete(DataController.USER_SETTINGS_PATH)
        DataController.loadSettings(Nothing)
        Assert.True(File.Exists(DataController.USER_SETTINGS_PATH))
        ' getSettingValueByName returns text, so the default standard pressure of 1.01325 is
        ' parsed before the comparison.
        Assert.Equal(1.01325, Double.Parse(DataController.getSettingValueByName(NameList.STANDARD_PRESSURE)), 9)
        ' The corrosion model setting is an option index. Index 1 reads back as the non-ideal
        ' model's name in the next assertion.
        Assert.Equal(1, CInt(DataController.getSettingValueByName(NameList.CORROSION_MODEL)))
        Assert.Equal(NameList.NONIDEAL_CORROSION_MODEL, DataController.getAllSettings().getParameter(NameList.CORROSION_MODEL).getStringValue())
    End Sub

    <Fact>
    Public Sub SavedSettingsAreReadBack()
        DataController.loadSettings(Nothing)
        ' Index 0 selects the legacy model, as the read-back after the reload shows.
        CType(DataController.getAllSettings().getParameter(NameList.CORROSION_MODEL), OptionParameter).setValue(0, False)
        DataController.getAllSettings().getParameter(NameList.STANDARD_TEMPERATURE).setValue(20.0, False)
        DataController.getAllSettings().saveSettings()
        DataController.loadSettings(Nothing)
        Assert.Equal(NameList.LEGACY_CORROSION_MODEL, DataController.getAllSettings().getParameter(NameList.CORROSION_MODEL).getStringValue())
        Assert.Equal(20.0, DataController.getAllSettings().getParameter(NameList.STANDARD_TEMPERATURE).getDoubleValue(), 9)
        ' Deleting and reloading puts the defaults back, so later tests in the shared collection
        ' do not see these saved values.
        File.Delete(DataController.USER_SETTINGS_PATH)
        DataController.loadSettings(Nothing)
    End Sub

    <Fact>
    Public Sub ANewerSettingsFileIsReplacedByTheDefaults()
        ' The file written here claims version 2.3 against the defaults' 2.2, and its "15" values
        ' become "99". Loading it must throw it away: standard temperature reads 15 again and the
        ' file holds version 2.2.
        File.WriteAllText(DataController.USER_SETTINGS_PATH, File.ReadAllText(DataController.DEFAULT_SETTINGS_PATH) _
            .Replace("version=""2.2""", "version=""2.3""").Replace("currentValue=""15""", "currentValue=""99"""))
        DataController.loadSettings(Nothing)
        Assert.Equal(15.0, Double.Parse(DataController.getSettingValueByName(NameList.STANDARD_TEMPERATURE)), 9)
        Assert.Contains("version=""2.2""", File.ReadAllText(DataController.USER_SETTINGS_PATH))
    End Sub
End Class
