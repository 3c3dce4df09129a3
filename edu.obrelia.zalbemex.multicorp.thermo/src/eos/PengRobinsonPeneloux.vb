' Subclass of PengRobinsonEOS adding no members beyond a base-calling constructor.
Namespace eos

    Public Class PengRobinsonPeneloux
        Inherits PengRobinsonEOS
        Public Sub New()
            MyBase.New()
        End Sub


    End Class

End Namespace
