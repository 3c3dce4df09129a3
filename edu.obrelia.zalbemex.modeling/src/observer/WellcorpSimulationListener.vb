Namespace observer
''' <summary>
''' Listener for responding to changes in WellcorpSimulation.
''' </summary>
''' <remarks></remarks>
Public Interface WellcorpSimulationListener
    Inherits IListener
    Sub onSimulationModeChanged(ByVal newMode As Integer)
    Sub onCorrosionPointTableChanged()
    ''' <summary>
    ''' pointModels defaults to Nothing, so implementers must handle calls made without the
    ''' dictionary.
    ''' </summary>
    Sub onPointStatusChanged(Optional pointModels As Generic.Dictionary(Of Integer, basemodel.AbstractModel) = Nothing)
End Interface
End Namespace
