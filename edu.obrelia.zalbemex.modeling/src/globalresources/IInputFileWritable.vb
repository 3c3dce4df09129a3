' Contract for types that emit themselves as an XElement and remove or modify their content at a
' path within an existing XML document.
Imports System.Xml
Imports System.Xml.Linq

Namespace globalresources
Public Interface IInputFileWritable
    Function createXElement() As System.Xml.Linq.XElement
    Sub removeContent(ByVal xDoc As System.Xml.XmlDocument, xDocPath As String, ByVal parent As System.Xml.XmlElement)
    Sub modifyContent(ByVal xDoc As XDocument, ByVal xDocType As Integer, ByVal xDocPath As String)
End Interface
End Namespace
