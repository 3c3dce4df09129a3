' Represents a named, serializable group of parameters inside the model tree. It hands automatic
' calculation up to its parent and uses the parameter-group name for both its tag and its model
' type. It also holds table display options, a display order and an imported flag. Changing its
' visibility notifies registered state listeners, and it finds its own XML element by matching
' both its own name and its parent's name.
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports System.collections.Generic
Imports System.Xml.Linq


Namespace basemodel
	<Serializable>
	Public Class ParamGroup
		Inherits AbstractModel
		Private isImported As Boolean = False

		Public Sub New(ByRef parent As AbstractModel, name As String)
			MyBase.New(parent, name)
		End Sub

		Public Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' A group with no parent, as used to build an element of its own.
		''' </summary>
		Public Sub New(name As String)
			' This constructor passes no parent, yet autoCalculate and getCurrentNode both read
			' mParent, so a parent must be assigned before either is called.
			MyBase.New()
			mModelName = name
		End Sub

		Public Overrides Sub autoCalculate()
			mParent.autoCalculate()
		End Sub
		Protected Overrides Function getTagName() As String
			Return NameList.PARAMETER_GROUP
		End Function

		Public Overrides Function getModelType() As String
			Return NameList.PARAMETER_GROUP
		End Function


		Public Property ShowInTable() As ShowInTableOptions
			Get
				Return mShowInTable
			End Get
			Set(ByVal value As ShowInTableOptions)
				mShowInTable = value
			End Set
		End Property

		Public Property DisplayOrder As Integer
			Get
				Return mDisplayOrder
			End Get
			Set(value As Integer)
				mDisplayOrder = value
			End Set
		End Property

		Public Property Imported As Boolean
			Get
				Return isImported
			End Get
			Set(value As Boolean)
				isImported = value
			End Set
		End Property

		Public Sub setVisibility(ByVal visible As Boolean)
			IsVisible = visible

			' Listeners are optional; with no list, the visibility still changes but no one is
			' told.
			If mModelListener Is Nothing Then
				Return
			End If

			Dim x As IListener

			For Each x In mModelListener
				' Only state listeners are notified; other kinds of listener in the list are
				' skipped.
				If TypeOf x Is ModelStateListener Then
					CType(x, ModelStateListener).onModelStateChanged(Me)
				End If
			Next
		End Sub

		Public Overrides Function getCurrentNode(xmlDoc As System.Xml.Linq.XContainer) As System.Xml.Linq.XElement
			' Matching the parent name as well tells apart groups that share a name under
			' different parents, e.g. two groups named X under parents A and B.
			Dim allMatch As IEnumerable(Of XElement) = From e In xmlDoc...<ParamGroup> Where e.@name = mModelName And e.Parent.@name = mParent.ModelName
			If allMatch.Count > 0 Then
				Return allMatch.FirstOrDefault()
			End If

			Return Nothing
		End Function

		Public Overrides Function getModelTag() As String
			Return XmlAttrName.xml_tagName_paramGroup
		End Function

		Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
			' Builds the new group from just the given parent and this group's name, not from its
			' display settings or imported flag.
			Return New ParamGroup(parent, mModelName)
		End Function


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
