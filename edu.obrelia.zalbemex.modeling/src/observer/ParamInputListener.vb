Namespace observer
''' <summary>
''' Listener for tracking when parameters change from user input/modeling
''' </summary>
''' <remarks></remarks>
Public Interface ParamInputListener
    Inherits IListener
    ''' <summary>
    ''' didUserInput separates user edits from values set by the model.
    ''' </summary>
    Sub onGetUserInput(ByVal didUserInput As Boolean)
End Interface
End Namespace
