' Maps a model kind, given either as an enum member or as its integer code, to the factory for
' that kind, which it gets from each factory class's own shared accessor. Subclasses override
' createModel to build their default model.
Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace multicorp.factory
Public MustInherit Class AbstractModelFactory
    Public Enum AbstractModels
        CORROSIONCASE = 0
        COMPOSITION = 1
        CONDENSATION = 2
        FLOW = 3
        CORROSION = 4
        PIPELINE = 5
        THERMOCORP = 6
        WELL = 7
    End Enum

    ''' <summary>
    ''' Creates a default model.
    ''' </summary>
    ''' <returns>the default model</returns>
    Public Overridable Function createModel() As AbstractModel
        ' Callers get Nothing from any factory that does not override this method.
        Return Nothing
    End Function

    Public Shared Function getFactory(modelType As Integer) As AbstractModelFactory
        ' CType does not check the range, so an integer outside 0 to 7, such as 9, converts
        ' without error, falls through to Case Else and yields Nothing.
        Return getFactory(CType(modelType, AbstractModels))
    End Function

    Public Shared Function getFactory(abstractModelName As AbstractModels) As AbstractModelFactory
        Select Case abstractModelName
            Case AbstractModels.CORROSIONCASE
                Return CaseFactory.getCaseFactory()
            Case AbstractModels.COMPOSITION
                Return CompositionFactory.getCorrosionFactory()
            Case AbstractModels.CONDENSATION
                Return CondensationFactory.getCondensationFactory()
            Case AbstractModels.FLOW
                Return FlowFactory.getFlowFactory()
            Case AbstractModels.CORROSION
                Return CorrosionFactory.getCorrosionFactory()
            Case AbstractModels.PIPELINE
                Return PipeLineFactory.getPipeLineFactory()
            Case AbstractModels.THERMOCORP
                Return ThermocorpFactory.getThermocorpFactory()
            Case AbstractModels.WELL
                Return WellFactory.getWellFactory()
            Case Else
                Return Nothing
        End Select
    End Function

End Class
End Namespace
