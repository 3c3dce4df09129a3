Option Explicit On
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports System.Globalization


Namespace basemodel

	''' <summary>
	''' Abstract case that holds several named models. Subclasses supply model lookup, flow type
	''' selection and the current section and point.
	''' </summary>
	Public MustInherit Class AggregateModel
		Inherits AbstractModel
		Protected language As String
		Protected isSaved As Boolean = False
		Public CASE_ACTION As CaseAction = CaseAction.Unknown   'to flag if the case is new or existing when open or saveas, initial value is Unknown

		Protected mFileManager As edu.obrelia.zalbemex.modeling.globalresources.InputFileManager  'File Handling Class

#Region "Access Functions"
		Public Enum CaseAction
			Unknown = -1    'NOT INITIALIZED
			[New] = 1
			''' <summary>
			''' Existing takes the value 2, following New.
			''' </summary>
			[Existing]
			' The same actions under the names other versions use.
			CASE_NEW = [New]
			NEW_CASE = [New]
			CREATE = [New]
			CASE_LOAD = [Existing]
			LOAD = [Existing]
		End Enum


		Public Property Saved() As Boolean
			Get
				Return isSaved
			End Get
			Set(ByVal Value As Boolean)
				isSaved = Value
			End Set
		End Property

		Public Property fileManager() As edu.obrelia.zalbemex.modeling.globalresources.InputFileManager
			Get
				Return mFileManager
			End Get
			Set(ByVal Value As edu.obrelia.zalbemex.modeling.globalresources.InputFileManager)
				mFileManager = Value
			End Set
		End Property
#End Region



		Public Function getCultureInfo() As System.Globalization.CultureInfo
			Dim ci As System.Globalization.CultureInfo = Nothing

			' Throws if readLanguage has not run, or if the stored name is not a culture .NET
			' recognises.
			ci = New System.Globalization.CultureInfo(language)

			Return ci
		End Function

		Public Sub setLanguage(ByRef name As String)
			' This writes the case language parameter only. The language field, and so
			' getCultureInfo, keeps the value read from XML until readLanguage runs again.
			getParameter(NameList.CASE_LANGUAGE).setValue(name, True, True, False, False)
		End Sub
		Protected Overrides Sub readLanguage()
			' Throws NullReferenceException when the input node has no language attribute.
			language = mInputXmlNode.Attribute("language").Value
		End Sub

		Public MustOverride Sub setModel(ByVal modelName As String, ByVal model As AbstractModel)

		Public MustOverride Function getModel(ByVal modelName As String) As AbstractModel

		Public MustOverride Function getCurrentSection() As ParamRow

		Public MustOverride Function getCurrentPoint() As Integer

		Public MustOverride Sub selectFlowType(ByVal flowType As Integer, ByVal useEmptyModel As Boolean)
		''' <summary>
		''' The default does nothing; override it only where corrosion type changes the case.
		''' </summary>
		Public Overridable Sub selectCorrosionType(ByVal corrosionType As Integer)
		End Sub
		Public MustOverride Sub setCurrentSection(ByRef section As ParamRow)

		Public MustOverride Sub setCurrentPoint(ByRef point As Integer)
	

		Public MustOverride Function readyForLineModel() As Boolean

		Public Overridable Sub clearModel(ByVal modelName As String)

		End Sub

		Public Overridable Sub generateCaseFile(ByVal caseFileName As String)
		End Sub

		'alternate method to add section/plotpoint for use with section generator classes	
		Public Overrides Sub addSection()
		End Sub

		''' <summary>
		''' associates a section with a modelname to be plotted
		''' </summary>
		''' <param name="modelName"></param>
		'''<param name="displayName">name for legend</param>
		Public Overrides Sub addSection(modelName As String, Optional displayName As String = Nothing)
		End Sub

	End Class
End Namespace
