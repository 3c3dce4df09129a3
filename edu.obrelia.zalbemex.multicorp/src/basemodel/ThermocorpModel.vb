' Abstract base for the Pourbaix plot models. The aggregate constructor registers the instance
' under the Pourbaix model name, and subclasses supply the plot title, axis labels, axis ranges
' and legend species. getSeries hands out the mSeriesList field itself.
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace basemodel

    Public MustInherit Class ThermocorpModel
        Inherits AbstractModel

        Protected mSpeciesHashTable As Hashtable
        Protected mSeriesList As List(Of Series)


        ''' <summary>
        ''' Initiates a Thermocorp Model
        ''' </summary>
        ''' <remarks>
        ''' Type initiated as the Pourbaix model type
        ''' </remarks>
        Public Sub New()
            ' This constructor sets only the model type; it has no aggregate and registers
            ' nowhere.
            mModelType = NameList.MODEL_TYPE_POURBAIX_MODEL
        End Sub

        Public Sub New(ByRef cc As AggregateModel)
            MyBase.New(cc, NameList.MODEL_NAME_POURBAIX_MODEL)
            ' A Nothing aggregate skips registration, leaving the model unreachable through the
            ' aggregate.
            If Not cc Is Nothing Then
                cc.setModel(NameList.MODEL_NAME_POURBAIX_MODEL, Me)
            End If
        End Sub


        Public Function getSeries() As List(Of Series)
            Return mSeriesList
        End Function

        Public MustOverride Function getPlotName() As String
        Public MustOverride Function getYAxisLabel() As String
        Public MustOverride Function getXAxisLabel() As String
        Public MustOverride Function getXAxisMin() As Double
        Public MustOverride Function getXAxisMax() As Double
        Public MustOverride Function getYAxisMin() As Double
        Public MustOverride Function getYAxisMax() As Double
        Public MustOverride Function getLegends() As ThermocorpSpecies()

    End Class

End Namespace
