Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports edu.obrelia.zalbemex.multicorp.factory

''' <summary>
''' The program's user folders (settings, case temp folders) point into a fresh temp folder, then
''' the program is set up as its start does. Cases are made as the program makes them. Tests that
''' use DataController share this collection.
''' </summary>
Public Module ModelingSetup
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "modeling-tests-" & Guid.NewGuid().ToString())
    Private mReady As Boolean = False

    Public Sub init()
        If mReady Then Return
        DataController.USER_SETTINGS_PATH = Path.Combine(Folder, "settings", "Settings.config")
        NameList.APP_TEMP_FOLDER_PATH = Path.Combine(Folder, "temp") & Path.DirectorySeparatorChar
        MulticorpRunner.initialize()
        mReady = True
    End Sub

    ''' <summary>A new case from the default prototypes (CaseFactory), registered as the current case.</summary>
    Public Function newCase() As CorrosionCase
        init()
        Return CType(CaseFactory.getCaseFactory().createModel(), CorrosionCase)
    End Function

    ''' <summary>A case file opened as the program opens one (CaseFactory), registered as the current case.</summary>
    Public Function openCase(ByVal file As String) As CorrosionCase
        init()
        Return CType(CaseFactory.getCaseFactory().createModel(Path.GetFileName(file), Path.GetDirectoryName(file) & Path.DirectorySeparatorChar), CorrosionCase)
    End Function

    ''' <summary>
    ''' A new case of water flow and that corrosion type, picked as a user picks them: the case's
    ''' handlers build its flow and chemistry through the factories. Then, when given, the chemistry
    ''' of another corrosion type (useChemistryOf) and a simulation type (selectSimulation).
    ''' </summary>
    Public Function newCase(ByVal corrosionType As AbstractCase.CorrosionType, Optional ByVal simuType As CorrosionModel.SimulationModelType = CorrosionModel.SimulationModelType.No_run,
                            Optional ByVal chemistryOf As AbstractCase.CorrosionType = AbstractCase.CorrosionType.None) As CorrosionCase
        Dim cc As CorrosionCase = newCase()
        cc.getParameter(NameList.FLOW_TYPE).setValue(CInt(FlowModel.FlowType.Water_Flow))
        cc.getParameter(NameList.CORROSION_TYPE).setValue(CInt(corrosionType))
        If chemistryOf <> AbstractCase.CorrosionType.None Then useChemistryOf(cc, chemistryOf)
        If simuType <> CorrosionModel.SimulationModelType.No_run Then selectSimulation(cc, simuType)
        Return cc
    End Function

    ''' <summary>
    ''' The case's chemistry replaced, as its corrosion type handler replaces it, by the one the
    ''' composition factory builds for that type (CompositionModel, the known-pH chemistry, for TLC;
    ''' SupercorpChemistry for CO2).
    ''' </summary>
    Public Function useChemistryOf(ByVal cc As AbstractCase, ByVal corrosionType As AbstractCase.CorrosionType) As ChemistryModel
        cc.clearModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)
        Dim chem As ChemistryModel = CompositionFactory.getCorrosionFactory().createModel(cc, corrosionType)
        If cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL) IsNot Nothing Then cc.getModel(NameList.MODEL_TYPE_FLOW_MODEL).listenToPrerequisiteModels()
        Return chem
    End Function

    ''' <summary>
    ''' The simulation type picked as the runner picks it: the case's handler builds the corrosion model
    ''' (returned) and its result through the factories.
    ''' </summary>
    Public Function selectSimulation(ByVal cc As AbstractCase, ByVal simuType As CorrosionModel.SimulationModelType) As CorrosionModel
        CType(cc.getParameter(NameList.SIMU_TYPE), OptionParameter).setOptionEnabled(simuType, True)
        cc.getParameter(NameList.SIMU_TYPE).setValue(CInt(simuType))
        Return cc.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
    End Function
End Module

<CollectionDefinition("DataController")>
Public Class DataControllerCollection
End Class
