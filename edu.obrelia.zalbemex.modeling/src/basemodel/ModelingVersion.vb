' Reports the name and version of the assembly that contains this class and builds a shared title
' from two shared strings.
Imports edu.obrelia.zalbemex.util
Namespace basemodel
	<Serializable()>
	Public Class ModelingVersion
		Inherits AbstractVersion

		''' <summary>
		''' Evaluated once, when the class is first used; the leading " in " lets it be appended
		''' straight after other text.
		''' </summary>
		Public Shared Property folder As String = " in " &
										 System.Reflection.Assembly.GetExecutingAssembly.Location

		Public Sub New()
			' The executing assembly here is the one that holds this class, not the calling
			' program.
			MyBase.Name = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
			MyBase.Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
		End Sub

		Private Shared mTitleName As String

		Private Shared mTitleSuffix As String

		Public Shared ReadOnly Property Title() As String
			Get
				Return mTitleName + mTitleSuffix
			End Get
		End Property

		Public Shared Sub configureModes()

		End Sub

	End Class
End Namespace
