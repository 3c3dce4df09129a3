' Abstract pipeline model that subclasses fill with PipeSection objects. The subclasses keep the
' section table and name new sections. They walk the sections in order through getSection,
' getNextSection and isLastSection, and they track which section is selected. The plot hooks
' default to Nothing, meaning no axis name, axis parameter or title unless a subclass supplies
' one.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports System.Collections

Namespace basemodel
<Serializable()>
Public MustInherit Class AbstractPipeline
    Inherits edu.obrelia.zalbemex.modeling.basemodel.AbstractModel

    Public MustOverride Function getSectionTable() As Hashtable
    Public MustOverride Function getPlotSeries() As ArrayList
    Public MustOverride Function genSectionName() As String
    Public MustOverride Function getCurrentLength() As Double
    Public MustOverride Function getAllSections() As ParamGroup()
    Public MustOverride Sub changeSectionName(oldName As String, newName As String)
    Public MustOverride Function getSection(index As Integer) As PipeSection
    Public MustOverride Function isLastSection(ByRef section As PipeSection) As Boolean

    Public MustOverride Sub resetPipeLine()
    Public MustOverride Function getNextSection(ByRef section As PipeSection) As PipeSection

#Region "Section Functions"


    Public MustOverride Sub copySection(selectedSec As PipeSection)

    ''' <summary>
    ''' notify defaults to True; what passing False changes is decided by each subclass.
    ''' </summary>
    Public MustOverride Sub removeSection(p As PipeSection, Optional notify As Boolean = True)

    Public MustOverride Sub removeAllSections()
    Public MustOverride Function getTotalPointCount() As Double
#End Region

#Region "New Functions"


    Public MustOverride Sub updateState()
    Public MustOverride Sub setSelectedPipeSection(secName As String)
    Public MustOverride Function getSelectionPipeSection() As PipeSection
    Public MustOverride Function getPipeSection(secName As String) As ParamGroup
    Public MustOverride Sub addInsulationLayer()
    Public MustOverride Sub removeInsulationLayer()


#End Region

    ''' <summary>
    ''' Passes the case and the given type string to the base constructor, so the argument decides
    ''' the model type whatever its parameter name says.
    ''' </summary>
    Protected Sub New(cc As AggregateModel, MODEL_TYPE_PIPELINE As String)
        MyBase.New(cc, MODEL_TYPE_PIPELINE)
    End Sub

    ''' <summary>
    ''' With no case given, the model type is set directly to the pipeline type.
    ''' </summary>
    Protected Sub New()
        mModelType = NameList.MODEL_TYPE_PIPELINE
    End Sub

    ''' <summary>
    ''' These plot hooks return Nothing unless a subclass overrides them.
    ''' </summary>
    Public Overridable Function getPlotXAxisName() As String
        Return Nothing
    End Function

    Public Overridable Function getPlotYAxisName() As String
        Return Nothing
    End Function

    Public Overridable Function getPlotXAxisParam() As AbstractParameter
        Return Nothing
    End Function

    Public Overridable Function getPlotYAxisParam() As AbstractParameter
        Return Nothing
    End Function

    Public Overridable Function getPlotTitle() As String
        Return Nothing
    End Function


End Class
End Namespace
