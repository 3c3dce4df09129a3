Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports System.Xml.Linq

Namespace basemodel
	''' <summary>
	''' A group whose children are rows (ParamRow) of the same kind, kept in display order. New
	''' rows are built from the ParamRowDef that the table's rowTemplateName names.
	''' </summary>
	<Serializable>
	Public Class ParamTable
		Inherits ParamGroup

		Public Enum Placement
			before
			after
			last
		End Enum

		Private mRowTemplateName As String = ""

		Public Sub New(ByRef parent As AbstractModel, name As String)
			MyBase.New(parent, name)
		End Sub

		Public Sub New()
			MyBase.New()
		End Sub

		Protected Overrides Function getTagName() As String
			Return NameList.PARAMETER_TABLE
		End Function

		Public Overrides Function getModelTag() As String
			Return XmlAttrName.xml_tagName_paramTable
		End Function

		Public Overrides Function getCurrentNode(xmlDoc As XContainer) As XElement
			Return (From e In xmlDoc...<ParamTable> Where e.@name = mModelName And e.Parent.@name = mParent.ModelName).FirstOrDefault()
		End Function

		''' <summary>The rows listed in the node are made from the row definition.</summary>
		Protected Overrides Sub generateParamsOfNode(ByVal xNode As XElement)
			MyBase.generateParamsOfNode(xNode)
			If xNode.Attribute(XmlAttrName.xml_attr_paramRowTemplate) IsNot Nothing Then
				mRowTemplateName = xNode.Attribute(XmlAttrName.xml_attr_paramRowTemplate).Value
			End If
			For Each rowNode As XElement In xNode.Elements(XmlAttrName.xml_tagName_paramRow)
				addNewRow(rowNode.@name)
			Next
		End Sub

		''' <summary>
		''' Rows of the input that the table lacks are made first (class from their className), so
		''' that every ParamRow element of the input is read into a row of the same name.
		''' </summary>
		Public Overrides Sub readParamNode(ByVal xInputDoc As XDocument, ByVal nodeName As String)
			MyBase.readParamNode(xInputDoc, nodeName)
			If mInputXmlNode Is Nothing Then Exit Sub
			If mInputXmlNode.Attribute(XmlAttrName.xml_attr_paramRowTemplate) IsNot Nothing Then
				mRowTemplateName = mInputXmlNode.Attribute(XmlAttrName.xml_attr_paramRowTemplate).Value
			End If
			For Each rowNode As XElement In mInputXmlNode.Elements(XmlAttrName.xml_tagName_paramRow)
				If Not mParamGroupsHashTable.ContainsKey(rowNode.@name) Then
					addRow(If(findType(rowNode.@className), getRowType()), rowNode.@name)
				End If
				mInputParamGroupsHashTable.Add(rowNode.@name, rowNode)
			Next
		End Sub

		Public Overrides Sub createModelAttributes()
			MyBase.createModelAttributes()
			modelAttributes.Add(New XAttribute(XmlAttrName.xml_attr_paramRowTemplate, mRowTemplateName))
		End Sub

		Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
			Return New ParamTable(parent, mModelName) With {.mRowTemplateName = mRowTemplateName}
		End Function

		''' <summary>A table's parameters are those of its rows; the first row holding the name answers.</summary>
		Public Overrides Function getParameter(ByVal paraName As String) As param.AbstractParameter
			Dim parameter As param.AbstractParameter = CType(mParamHashTable.Item(paraName), param.AbstractParameter)
			If parameter IsNot Nothing Then Return parameter
			For Each row As ParamGroup In getParamGroups()
				parameter = row.getParameter(paraName)
				If parameter IsNot Nothing Then Return parameter
			Next
			Return Nothing
		End Function

		''' <summary>Appends a row built from the row definition, with its default values.</summary>
		Public Function addNewRow(ByVal rowName As String) As ParamRow
			Return addRow(getRowType(), rowName)
		End Function

		Private Function addRow(ByVal rowType As Type, ByVal rowName As String) As ParamRow
			Dim row As ParamRow = CType(Activator.CreateInstance(rowType, New Object() {Me, rowName}), ParamRow)
			If String.IsNullOrEmpty(row.TemplateName) Then row.TemplateName = mRowTemplateName
			row.readDefaultValue(DataController.getDefaultXDoc(), True)
			row.DisplayOrder = If(getNumberOfRow() = 0, 1, getLastRow().DisplayOrder + 1)
			addParamGroup(row)
			Return row
		End Function

		Public Function getNumberOfRow() As Integer
			Return mParamGroupsHashTable.Count
		End Function

		''' <summary>The last row in display order, or Nothing for an empty table.</summary>
		Public Function getLastRow() As ParamRow
			Dim rows As ParamGroup() = getParamGroups()
			If rows.Length = 0 Then Return Nothing
			Return CType(rows(rows.Length - 1), ParamRow)
		End Function

		Public Sub deleteLastRow()
			Dim row As ParamRow = getLastRow()
			If row IsNot Nothing Then mParamGroupsHashTable.Remove(row.ModelName)
		End Sub

		''' <summary>The value of the named parameter in the row at rowIndex (0-based, display order).</summary>
		Public Function getColumnAt(ByVal columnName As String, ByVal rowIndex As Integer) As Double
			Return getParamGroups()(rowIndex).getParameter(columnName).getDoubleValue()
		End Function

		Private Function getRowType() As Type
			Dim def As XElement = (From e In DataController.getDefaultXDoc().Descendants(XmlAttrName.xml_tagName_paramRowDef) Where e.@name = mRowTemplateName).FirstOrDefault()
			If def IsNot Nothing AndAlso def.@className IsNot Nothing Then Return findType(def.@className)
			Return GetType(ParamRow)
		End Function

		''' <summary>A class by its full name in any loaded assembly, or Nothing.</summary>
		Private Shared Function findType(ByVal className As String) As Type
			If className Is Nothing Then Return Nothing
			For Each a As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
				Dim t As Type = a.GetType(className)
				If t IsNot Nothing Then Return t
			Next
			Return Nothing
		End Function
	End Class
End Namespace
