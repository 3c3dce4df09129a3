' Contract for a named data connection that parses a connection string or argument array, rebuilds
' the string, loads a DataSet and resets.
Imports System.Data

Namespace helper
Public Interface IConnect
    Function getName() As String
    Function loadData() As DataSet
    Sub parseConnectionString(ByVal connectionString As String)
    Sub parseConnectionString(ByVal args() As String)
    Function toConnectionString() As String
    Sub reset()
    Function getInstruction() As String
End Interface
End Namespace
