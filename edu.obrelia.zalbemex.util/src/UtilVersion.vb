''' <summary>
''' Fills the inherited Name and Version with the name and version of the assembly that contains
''' this code.
''' </summary>
Public Class UtilVersion
    Inherits AbstractVersion
    Public Sub New()
        Me.Name = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
        Me.Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
    End Sub

End Class
