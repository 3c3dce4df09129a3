Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.composition

Namespace corrosion
    ''' <summary>
    ''' Cases for the corrosion tests: a case of the given corrosion type with its chemistry (from
    ''' default.xml), the gas-water flow model and a pipeline, registered as the current case, as the
    ''' program's CorrosionCase (006) would hold them.
    ''' </summary>
    Public Module CorrosionSetup

        Public Function newCase(ByVal corrosionType As Integer, ByVal chem As ChemistryModel) As CorrosionTestCase
            ModelingSetup.init()
            Dim tc As New CorrosionTestCase()
            tc.readDefaultValue(DataController.getDefaultXDoc(), True)
            DataController.setCorrosionCase(tc)
            tc.getParameter(NameList.CORROSION_TYPE).setValue(corrosionType, False, False)
            tc.getParameter(NameList.FLOW_TYPE).setValue(AbstractCase.FlowType.GAS_LIQUID_FLOW, False, False)
            attach(tc, chem)
            attach(tc, New EmptyGasLiquidFlow())
            Return tc
        End Function

        ''' <summary>The model with its default.xml parameters, registered in the case.</summary>
        Public Function attach(Of T As AbstractModel)(ByVal tc As AbstractCase, ByVal model As T) As T
            model.readDefaultValue()
            model.setCorrosionCase(tc)
            Return model
        End Function

        Public Sub setValue(ByVal model As AbstractModel, ByVal name As String, ByVal value As Object)
            model.getParameter(name).setValue(value, False, False)
        End Sub
    End Module

    ''' <summary>
    ''' A case standing in for the program's CorrosionCase (006): models by type, the current section,
    ''' and a copy with copies of every model but the result.
    ''' </summary>
    Public Class CorrosionTestCase
        Inherits AbstractCase

        Public Sub New()
            language = NameList.CULTURE_NAME_EN_US
        End Sub

        Public Overrides Function makeNewPointModel() As PointModel
            Dim pm As New PointModel()
            pm.readDefaultValue()
            Return pm
        End Function

        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            Dim copy As New CorrosionTestCase()
            For Each param As AbstractParameter In getAllParameters()
                copy.addParameter(param.Clone(copy))
            Next
            copy.mCurrentSection = mCurrentSection
            For Each key As String In modelMap.Keys
                If key = NameList.MODEL_TYPE_CORROSION_RESULT Then Continue For
                copy.setModel(key, CType(getModel(key).Clone(copy, True), AbstractModel))
            Next
            copy.fileManager = fileManager.clone()
            Return copy
        End Function

        ''' <summary>The case's own parameter, or else the first model's that has it.</summary>
        Public Overrides Function getParameter(ByVal paraName As String) As AbstractParameter
            Dim param As AbstractParameter = MyBase.getParameter(paraName)
            If param IsNot Nothing Then Return param
            For Each model As AbstractModel In modelMap.Values
                param = model.getParameter(paraName)
                If param IsNot Nothing Then Return param
            Next
            Return Nothing
        End Function

        Public Overrides Sub performPreInitializationTasks()
        End Sub
        Public Overrides Sub performPostInitializationTasks()
        End Sub
        Public Overrides Function generateInputXMLDoc() As XDocument
            Return New XDocument()
        End Function
        Public Overrides Function getOutputXMLPath() As String
            Return ""
        End Function
        Public Overrides Function getCurrentSection() As ParamRow
            Return mCurrentSection
        End Function
        Public Overrides Sub setCurrentSection(ByRef section As ParamRow)
            mCurrentSection = CType(section, edu.obrelia.zalbemex.multicorp.linetopography.PipeSection)
        End Sub
        Public Overrides Function getCurrentPoint() As Integer
            Return mCurrentPoint
        End Function
        Public Overrides Sub setCurrentPoint(ByRef point As Integer)
            mCurrentPoint = point
        End Sub
        Public Overrides Sub selectFlowType(flowType As Integer, useEmptyModel As Boolean)
        End Sub
        Public Overrides Sub addSection()
        End Sub
        Public Overrides Sub addSection(modelName As String, Optional displayName As String = Nothing)
        End Sub
    End Class
End Namespace
