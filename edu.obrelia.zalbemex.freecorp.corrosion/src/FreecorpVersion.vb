''' <summary>
''' Fills the inherited Name and Version from the identity of the assembly that contains this class.
''' </summary>
Public Class FreecorpVersion
    Inherits edu.obrelia.zalbemex.util.AbstractVersion

    Public Sub New()
        MyBase.Name = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
        MyBase.Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
    End Sub
End Class
