' Stores one chemical element's atomic number, name, symbol and mass, set only by the constructor
' into read-only properties; ToString returns the symbol.
Namespace utils
Public Class Element

    ReadOnly Property AtomicMass As Double

    ReadOnly Property AtomicNumber As Integer

    ReadOnly Property Name As String

    ReadOnly Property Symbol As String

    Public Sub New(number As Integer, name As String, symbol As String, mass As Double)
        _AtomicMass = mass
        _AtomicNumber = number
        _Name = name
        _Symbol = symbol
    End Sub

    Public Overrides Function ToString() As String
        Return Symbol
    End Function
End Class
End Namespace
