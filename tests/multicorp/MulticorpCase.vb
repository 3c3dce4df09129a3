Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.composition

Namespace multicorp
    ''' <summary>
    ''' Test helper: a corrosion case with the parameters of default.xml's CorrosionCase entry that,
    ''' like the program's case, finds a parameter in its models when it has none of that name.
    ''' </summary>
    Public Class MulticorpCase
        Inherits AbstractCase

        Public Sub New()
            ModelingSetup.init()
            readDefaultValue()
            DataController.setCorrosionCase(Me)
        End Sub

        ''' <summary>
        ''' A BLC case with water flow, its chemistry (CompositionModel, pH known) and its flow, set
        ''' up as the composition and flow factories do.
        ''' </summary>
        Public Shared Function create(Optional chemistry As ChemistryModel = Nothing) As MulticorpCase
            Dim cc As New MulticorpCase()
            cc.getParameter(NameList.CORROSION_TYPE).setValue(1)
            cc.getParameter(NameList.FLOW_TYPE).setValue(1)
            cc.getParameter(NameList.SIMU_TYPE).setValue(1)
            If chemistry Is Nothing Then chemistry = New CompositionModel()
            chemistry.readDefaultValue()
            chemistry.setCorrosionCase(cc)
            chemistry.setupParamsDependency()
            Dim flow As New EmptyGasLiquidFlow()
            flow.readDefaultValue()
            flow.setCorrosionCase(cc)
            Return cc
        End Function

        Public Overrides Function getParameter(ByVal paraName As String) As AbstractParameter
            Dim param As AbstractParameter = MyBase.getParameter(paraName)
            If param IsNot Nothing Then Return param
            For Each model As AbstractModel In getModels()
                param = model.getParameter(paraName)
                If param IsNot Nothing Then Return param
            Next
            Return Nothing
        End Function

        Public Overrides Sub performPreInitializationTasks()
        End Sub

        Public Overrides Sub performPostInitializationTasks()
        End Sub

        ''' <summary>The header, then the chemistry, flow and corrosion model blocks, as the program's case writes them.</summary>
        Public Overrides Sub writeCaseFile(ByRef caseFileStream As StreamWriter)
            MyBase.writeCaseFile(caseFileStream)
            For Each modelType As String In {NameList.MODEL_TYPE_CHEMISTRY_MODEL, NameList.MODEL_TYPE_FLOW_MODEL, NameList.MODEL_TYPE_CORROSION_MODEL}
                If getModel(modelType) IsNot Nothing Then getModel(modelType).writeCaseFile(caseFileStream)
            Next
        End Sub

        Public Overrides Function generateInputXMLDoc() As XDocument
            Return New XDocument(New XElement("Case"))
        End Function

        Public Overrides Function getOutputXMLPath() As String
            Return fileManager.mtempFolderPath
        End Function

        Public Overrides Function makeNewPointModel() As PointModel
            Dim pm As New PointModel()
            pm.readDefaultValue()
            Return pm
        End Function

        Private mPoint As Integer

        Public Overrides Function getCurrentSection() As ParamRow
            Return mCurrentSection
        End Function

        Public Overrides Sub setCurrentSection(ByRef section As ParamRow)
            mCurrentSection = CType(section, edu.obrelia.zalbemex.multicorp.linetopography.PipeSection)
        End Sub

        Public Overrides Function getCurrentPoint() As Integer
            Return mPoint
        End Function

        Public Overrides Sub setCurrentPoint(ByRef point As Integer)
            mPoint = point
        End Sub

        Public Overrides Sub selectFlowType(ByVal flowType As Integer, ByVal useEmptyModel As Boolean)
        End Sub

        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            Return New MulticorpCase()
        End Function
    End Class
End Namespace
