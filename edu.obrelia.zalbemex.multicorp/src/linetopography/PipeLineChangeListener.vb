' Listener contract that hands observers a changed pipe section together with the PipeLine change
' kind.
Imports edu.obrelia.zalbemex.modeling.observer
Namespace linetopography
    Public Interface PipeLineChangeListener
        Inherits IListener
        Sub onPipeSectionChanged(p As PipeSection, change As PipeLine.PipeLineChange)
    End Interface
End Namespace
