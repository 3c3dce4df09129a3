' Listener contract notifying observers that the analysis type changed, without passing any
' details.
Imports edu.obrelia.zalbemex.modeling.observer
Namespace postprocessing
    Public Interface AnalysisTypeListener
        Inherits IListener
        Sub onAnalysisTypeChanged()
    End Interface
End Namespace
