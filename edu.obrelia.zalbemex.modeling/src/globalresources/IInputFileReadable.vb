' Contract for filling values from an input XML document, or from defaults with optional
' overwrite.
Namespace globalresources
Public Interface IInputFileReadable
    Sub readInputValue(ByVal inputDoc As System.Xml.Linq.XDocument)
    Sub readDefaultValue(ByVal defaultDoc As System.Xml.Linq.XContainer, ByVal isOverwriting As Boolean)
End Interface
End Namespace
