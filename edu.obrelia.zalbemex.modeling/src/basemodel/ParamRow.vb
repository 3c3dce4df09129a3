Imports edu.obrelia.zalbemex.modeling.globalresources
Imports System.Xml.Linq

Namespace basemodel
	''' <summary>
	''' One row of a ParamTable. Its defaults come from the ParamRowDef element named by its
	''' template; in a case file it is a ParamRow element under its table.
	''' </summary>
	<Serializable>
	Public Class ParamRow
		Inherits ParamGroup

		Public Sub New(ByRef parent As AbstractModel, name As String)
			MyBase.New(parent, name)
		End Sub

		Public Sub New()
			MyBase.New()
		End Sub

		''' <summary>Name of the ParamRowDef this row is built from.</summary>
		Public Property TemplateName As String
			Get
				Return mTemplateName
			End Get
			Set(value As String)
				mTemplateName = value
			End Set
		End Property

		Protected Overrides Function getTagName() As String
			Return NameList.PARAMETER_ROW
		End Function

		Public Overrides Function getModelTag() As String
			Return XmlAttrName.xml_tagName_paramRow
		End Function

		''' <summary>
		''' A copy of the row definition renamed to this row, so that its groups find it as their
		''' parent; Nothing when the document has no definition of the template.
		''' </summary>
		Public Overrides Function getCurrentNode(xmlDoc As XContainer) As XElement
			Dim doc As XContainer = If(xmlDoc.Document, xmlDoc)
			Dim def As XElement = (From e In doc.Descendants(XmlAttrName.xml_tagName_paramRowDef) Where e.@name = mTemplateName).FirstOrDefault()
			If def Is Nothing Then Return Nothing
			Dim node As New XElement(def)
			node.@name = mModelName
			Return node
		End Function

		''' <summary>Makes the table (or other model) the row's parent.</summary>
		Public Sub setParent(ByVal parent As AbstractModel)
			mParent = parent
		End Sub

		Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
			Return New ParamRow(parent, mModelName) With {.TemplateName = mTemplateName}
		End Function

		''' <summary>The row's section diameter.</summary>
		Public Overridable Function getDiameter() As Double
			Return getParameter(NameList.SECTION_DIAMETER).getDoubleValue()
		End Function

		''' <summary>The open cross-section of a circular section of the row's diameter.</summary>
		Public Overridable Function calculateArea() As Double
			Return getDiameter() ^ 2 * Math.PI / 4
		End Function
	End Class
End Namespace
