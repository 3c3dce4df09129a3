Option Explicit On

#Region "Exception Handling"
Namespace basemodel
	''' <summary>
	''' Marked serializable so the exception can cross serialization boundaries; each derived class
	''' repeats the attribute because SerializableAttribute is not inherited.
	''' </summary>
	<System.Serializable()> _
	Public Class MulticorpException
		Inherits System.Exception

		Public Sub New()
		End Sub
		Public Sub New(ByVal message As String)
			MyBase.New(message)
		End Sub
		Public Sub New(ByVal message As String, ByVal inner As System.Exception)
			MyBase.New(message, inner)
		End Sub
	End Class
	<System.Serializable()> _
	Public Class InputException
		Inherits MulticorpException

		Public Sub New()
		End Sub
		Public Sub New(ByVal message As String)
			MyBase.New(message)
		End Sub
		Public Sub New(ByVal message As String, ByVal inner As System.Exception)
			MyBase.New(message, inner)
		End Sub
	End Class
	''' <summary>
	''' Hard and soft limit errors share the input parent, so one Catch on InputException handles
	''' both, while a narrower Catch can tell them apart.
	''' </summary>
	<System.Serializable()> _
	Public Class OutOfHardLimitsException
		Inherits InputException


		Public Sub New()
		End Sub
		Public Sub New(ByVal message As String)
			MyBase.New(message)
		End Sub
		Public Sub New(ByVal message As String, ByVal inner As System.Exception)
			MyBase.New(message, inner)
		End Sub
	End Class

	<System.Serializable()> _
	Public Class OutOfSoftLimitsException
		Inherits InputException

		Public Sub New()
		End Sub
		Public Sub New(ByVal message As String)
			MyBase.New(message)
		End Sub
		Public Sub New(ByVal message As String, ByVal inner As System.Exception)
			MyBase.New(message, inner)
		End Sub
	End Class
	<System.Serializable()> _
	Public Class InvalidNameException
		Inherits InputException
		Public Sub New()
		End Sub
		Public Sub New(ByVal message As String)
			MyBase.New(message)
		End Sub
		Public Sub New(ByVal message As String, ByVal inner As System.Exception)
			MyBase.New(message, inner)
		End Sub
	End Class
	''' <summary>
	''' Kept apart from the input branch, so handlers written for InputException do not catch
	''' calculation failures.
	''' </summary>
	<System.Serializable()> _
	Public Class CalculationException
		Inherits MulticorpException
		Public Sub New()
		End Sub
		Public Sub New(ByVal message As String)
			MyBase.new(message)
		End Sub
		Public Sub New(ByVal message As String, ByVal inner As System.Exception)
			MyBase.new(message, inner)
		End Sub
	End Class
	''' <summary>
	''' Derives from CalculationException, so any handler for calculation errors also catches it.
	''' </summary>
	<System.Serializable()> _
	Public Class NoIntersectionException
			Inherits CalculationException
		Public Sub New()
		End Sub
		Public Sub New(ByVal message As String)
			MyBase.new(message)
		End Sub
		Public Sub New(ByVal message As String, ByVal inner As System.Exception)
			MyBase.new(message, inner)
		End Sub
	End Class


#End Region
End Namespace
