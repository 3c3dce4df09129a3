' Declares an Archive class in the zalbemex namespace; the class has no members.
Imports edu.obrelia.zalbemex.util
Imports System.IO.Compression
Imports System.Xml.Serialization

Namespace Global.edu.obrelia.zalbemex
Public Class Archive

End Class
End Namespace
