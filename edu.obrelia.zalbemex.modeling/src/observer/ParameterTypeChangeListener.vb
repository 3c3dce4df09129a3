Namespace observer
''' <summary>
''' this listener is used when parameter type (input, output, none) is changed. it may be better for making
''' errors when the parameter is set as wrong type
''' </summary>
''' <remarks></remarks>
Public Interface ParameterTypeChangeListener
    Inherits IListener
    ''' <summary>
    ''' say parameter is output
    ''' </summary>
    ''' <remarks></remarks>
    Sub setAsOutput()
    ''' <summary>
    ''' say parameters is input
    ''' </summary>
    ''' <remarks></remarks>
    Sub setAsInput()
    ''' <summary>
    ''' set visibility
    ''' </summary>
    ''' <remarks></remarks>
    Sub setVisibility()
End Interface
End Namespace
