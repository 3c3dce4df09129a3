' Records the executing assembly's name and version in the inherited name and version fields on
' construction.
Imports edu.obrelia.zalbemex.util

Namespace composition
<Serializable()> Public Class CompositionVersion
    Inherits AbstractVersion

    Public Sub New()
        name = System.Reflection.Assembly.GetExecutingAssembly.GetName().Name()
        version = System.Reflection.Assembly.GetExecutingAssembly.GetName().Version()
    End Sub
End Class
End Namespace
