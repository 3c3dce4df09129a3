Namespace observer
''' <summary>
''' listener to changes in options
''' </summary>
''' <remarks></remarks>
Public Interface OptionChangeListener
    Inherits IListener
    ''' <summary>
    ''' HERE WE USE A STRING TO REQUEST FOR THE MSG. THIS WAY, WE COULD USE SEVERAL LISTENERS FOR EACH MSG.
    ''' </summary>
    ''' <param name="msgID">currently available: ic.Multicorp.flowType, ic.Multicorp.geometryType</param>
    ''' <remarks></remarks>
    Sub onOptionChange(ByVal msgID As String, ByVal index As Integer)
End Interface
End Namespace
