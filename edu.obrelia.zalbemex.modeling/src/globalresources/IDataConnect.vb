' Contract for loading a DataSet from a path, saving it back, and modifying it.
Imports System.Data

Namespace globalresources
Public Interface IDataConnect

    Sub Read(ds As DataSet, path As String)

    Sub Write(ds As DataSet, path As String)
    Sub Modify()

End Interface
End Namespace
