' Declares a public class in the plot namespace that has no members.
Namespace plot
Public Class Decorator

End Class
End Namespace
