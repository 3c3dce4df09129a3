' Reads the simple name and version of the assembly that contains this code through reflection
' when an instance is built, and stores them as this version's identity.
Imports System.Reflection

Namespace multicorp.basemodel
Public Class CorrosionCaseVersion
    Inherits edu.obrelia.zalbemex.util.AbstractVersion
    Public Sub New()
        Name = Assembly.GetExecutingAssembly().GetName().Name
        Version = Assembly.GetExecutingAssembly().GetName().Version
    End Sub
End Class
End Namespace
