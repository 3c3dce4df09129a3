Namespace eos

    ''' <summary>
    ''' Provides templates for derivative calculations so that the equation of state
    ''' can be solved without taking analytical derivatives of the functional form.
    ''' </summary>
    Public MustInherit Class AbstractHelmholtzEquationOfState

    End Class

End Namespace
