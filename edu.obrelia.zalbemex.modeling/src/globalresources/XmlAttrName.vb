' Collects the XML attribute and element names as string members, so every user of a name refers
' to one spelling. The Const members are attribute names. The Shared fields after them hold
' element tag names and further attributes for row templates, colors and start, end, interval and
' step values.
Namespace globalresources
Public Class XmlAttrName
    ''' <summary>
    ''' Const values are copied into each referencing assembly at compile time, so changing one
    ''' requires rebuilding those assemblies. The string value, not the member name, is what appears
    ''' in the XML.
    ''' </summary>
    Public Const xml_attr_name As String = "name"
    Public Const xml_attr_assembly As String = "assembly"
    Public Const xml_attr_className As String = "className"
    Public Const xml_attr_displayName As String = "displayName"
    Public Const xml_attr_ribbonTabName As String = "ribbonTabName"
    Public Const xml_attr_processNodeName As String = "processNodeName"
    Public Const xml_attr_helpName As String = "helpName"
    Public Const xml_attr_language As String = "language"
    Public Const xml_attr_version As String = "version"
    Public Const xml_attr_isParametric As String = "isParametric"
    Public Const xml_attr_showInTable As String = "showInTable"
    Public Const xml_attr_saveResult As String = "saveResult"
    Public Const xml_attr_border As String = "border"
    Public Const xml_attr_significantDigits As String = "significantDigits"
    Public Const xml_attr_toolTips As String = "toolTips"
    Public Const xml_attr_isVisible As String = "isVisible"
    Public Const xml_attr_flotoolsReport As String = "flotoolsReport"
    Public Const xml_attr_displayOrder As String = "displayOrder"
    Public Const xml_attr_flowDirection As String = "flowDirection"
    ''' <summary>
    ''' The member name and its value differ here: the attribute text is isTitleVisible.
    ''' </summary>
    Public Const xml_attr_titleVisible As String = "isTitleVisible"
    Public Const xml_attr_currentSelection As String = "currentSelection"
    Public Const xml_attr_defaultSelection As String = "defaultSelection"
    Public Const xml_attr_options As String = "options"
    Public Const xml_attr_isVarying As String = "isVarying"
    Public Const xml_attr_skipInstance As String = "skipInstance"
    Public Const xml_attr_unitIndex As String = "unitIndex"
    Public Const xml_attr_currentValue As String = "currentValue"
    Public Const xml_attr_displayUnit As String = "displayUnit"
    Public Const xml_attr_softLimit As String = "softLimit"
    Public Const xml_attr_hardLimit As String = "hardLimit"
    Public Const xml_attr_defaultValue As String = "defaultValue"
    Public Const xml_attr_unitType As String = "unitType"
    Public Const xml_attr_units As String = "units"
    Public Const xml_attr_isOutput As String = "isOutput"
    Public Const xml_attr_enabled As String = "enabled"
    Public Const xml_attr_hasResult As String = "hasResult"
    Public Const xml_attr_value As String = "value"
    Public Const xml_attr_unitSystem As String = "unitSystem"
    Public Const xml_attr_softLimitCheckParams As String = "softLimitCheckParams"
    ''' <summary>
    ''' Likewise, the attribute text is isChecked, not currentCheckState.
    ''' </summary>
    Public Const xml_attr_currentCheckState As String = "isChecked"
    Public Const xml_attr_preload As String = "preload"
    ''' <summary>
    ''' From here on the members are Shared fields, not Const, so they are read at run time. Without
    ''' ReadOnly, any code can reassign one and change the name for every later reader.
    ''' </summary>
    Public Shared xml_tagName_parameter As String = "Parameter"
    Public Shared xml_tagName_varyingparameter As String = "VaryingParameter"
    Public Shared xml_tagName_Model As String = "Model"
    Public Shared xml_tagName_Note As String = "Note"
    Public Shared xml_tagName_paramGroup As String = "ParamGroup"
    Public Shared xml_tagName_paramTable As String = "ParamTable"
    Public Shared xml_tagName_paramRow As String = "ParamRow"
    Public Shared xml_tagName_paramRowDef As String = "ParamRowDef"
    Public Shared xml_attr_paramRowTemplate As String = "rowTemplateName"
    Public Shared xml_attr_bgColor As String = "backgroundColor"
    Public Shared xml_attr_fgColor As String = "foregroundColor"
    Public Shared xml_attr_startValue As String = "startValue"
    Public Shared xml_attr_endValue As String = "endValue"
    Public Shared xml_attr_intervalValue As String = "intervalValue"
    Public Shared xml_attr_stepCounter As String = "stepCounter"
End Class
End Namespace
