' Callback telling listeners that the deviation survey has changed.
Namespace observer
Public Interface DeviationSurveyListener
    Inherits IListener

    Sub onDeviationSurveyChange()

End Interface
End Namespace
