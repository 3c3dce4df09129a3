Namespace basemodel
''' <summary>
''' Note in this model, we could choose not to implement Solvable.
''' We could get solving done in Modeling.  Then, we could get fd
''' approximations of the Jacobian.
''' </summary>
''' <remarks></remarks>
Public Interface Solvable

    ''' <summary>
    ''' Returns one scalar for a scalar x and parameter array p; inputName is passed through
    ''' unchanged.
    ''' </summary>
    Function getFunctionValue(ByVal x As Double, ByVal p() As Double, ByVal inputName As String) As Double

End Interface
End Namespace
