' Implements IDataConnect by reading a DataSet from, and writing it to, an XML file at the given
' path; Modify does nothing.
Imports System

Namespace globalresources
Public Class XmlDataConnect
    Implements IDataConnect

    Public Sub New()
    End Sub

    Public Sub Modify() Implements IDataConnect.Modify
    End Sub

    Public Sub Read(ds As DataSet, path As String) Implements IDataConnect.Read
        ds.ReadXml(path)
    End Sub

    Public Sub Write(ds As DataSet, path As String) Implements IDataConnect.Write
        ds.WriteXml(path)
    End Sub

End Class
End Namespace
