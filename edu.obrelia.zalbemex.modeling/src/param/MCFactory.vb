' Creates parameter objects from XML definition elements: generateParam finds an element by ID,
' falling back to getNode, then reads its className and name attributes and builds an instance of
' that class by reflection. If no element is found, the caller gets Nothing.
Imports System.Reflection
Imports System.Xml

Namespace param
Public Class MCFactory
    Public Shared Function getNode(doc As XmlDocument)
        Dim node As XmlNode = Nothing
        Dim modelName, nodeName As String
        modelName = Nothing
        nodeName = Nothing
        Try
        Catch ex As Exception
            Trace.WriteLine("Error retrieving node! Model Name: '" + modelName + "' | Node Name: '" + nodeName + "'" + vbNewLine + ex.Message + vbNewLine + ex.StackTrace)
        End Try
        Return node
    End Function
    Public Shared Function generateParam(xDoc As XmlDocument, modelName As String, nodeId As String) As AbstractParameter
        Dim node As XmlNode = Nothing
        'Find correct element node
        node = xDoc.GetElementById(nodeId)
        If node Is Nothing Then node = getNode(xDoc)
        If node Is Nothing = True Then
            Return Nothing
        End If

        Dim className As String = CType(node, XmlElement).GetAttribute("className")
        ' className must be resolvable by Type.GetType, which means assembly-qualified unless the
        ' type lives in the calling assembly or mscorlib.
        Dim cTypes As Type = Type.GetType(className)
        Dim constructors As ConstructorInfo() = cTypes.GetConstructors()
        Dim paramName As String = CType(node, XmlElement).GetAttribute("name")

        ' The parameter is built with no owning model and the element's name, so the first
        ' constructor must accept (model, String), as StringParameter's does.
        Dim param As AbstractParameter = constructors(0).Invoke(BindingFlags.CreateInstance, Nothing, New Object() {Nothing, paramName}, Nothing)

        Return param

    End Function

    Public Shared Function generateModel() As basemodel.AbstractModel
        Return Nothing
    End Function

End Class

End Namespace
