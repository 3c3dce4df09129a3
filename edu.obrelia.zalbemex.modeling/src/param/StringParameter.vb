' Holds a text-valued model parameter and carries its value between the in-memory field and
' several stores. The stores are XML definition and input nodes, a settings DataTable, text case
' files and Excel sheets. Loading happens through the read* methods, and persisting happens
' through the write*, createParameterAttributes and modifyContent methods. At run time setValue
' changes the value, marks the owning model modified and notifies listeners. Clone builds a new
' instance for another model, and cloneProperties then copies the string-specific state onto it.
Imports System.Data
Imports System.Linq
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace param
<Serializable>
Public Class StringParameter
    Inherits AbstractParameter

    ''' <summary>
    ''' Starts as an empty string, so reads made before any XML or settings load return "" rather
    ''' than Nothing.
    ''' </summary>
    Protected mParamValue As String = "" 'value for StringParameter

    Private mToolTips As String = "" 'Tool tips for the string parameter
    Public Property StringParamToolTips As String
        Get
            Return mToolTips
        End Get
        Set(value As String)
            mToolTips = value
        End Set
    End Property

    Public Property UserInputValidationFunc As Func(Of String, Boolean) = Nothing 'function checks whether the input is valid for the case

    Public Sub New(user As edu.obrelia.zalbemex.modeling.basemodel.AbstractModel, name As String)
        MyBase.New(user, name)
    End Sub

    Public Overrides Function getStringValue() As String
        Return mParamValue
    End Function 'return string value

    ''' <summary>
    ''' The calculate and limit flags are not used by this override. Output parameters take the
    ''' value unconditionally, set HasResult and leave the model unmodified.
    ''' </summary>
    Public Overrides Sub setValue(v As Object, Optional calculate As Boolean = True, Optional checkHardLimit As Boolean = True, Optional checkSoftLimit As Boolean = False, Optional suppressLimitWarnings As Boolean = False)
        If Me.IsOutput Then
            mParamValue = v
            notifyListeners("")
            If Me.IsOutput Then
                Me.HasResult = True
            End If
            Return
        End If

        ' Input values are compared as text, so assigning 5 when the value is already "5" changes
        ' nothing and raises no notification. For input parameters, v must not be Nothing.
        Dim tempValue = v.ToString


        If Not tempValue = mParamValue Then
            mParamValue = v
            ' mUser can be Nothing, for example when MCFactory builds the parameter without a
            ' model.
            If mUser IsNot Nothing Then
                mUser.setModified(True)
            End If
            notifyListeners("")
        End If
    End Sub

    Public Overrides Function getValue() As Object
        Return getStringValue()
    End Function

    Public Overrides Sub readParamInputAttributes()
        MyBase.readParamInputAttributes()
        ' The input node must carry a currentValue attribute. Without it, .Value is read on
        ' Nothing and throws.
        mParamValue = mParamInputNode.Attribute("currentValue").Value
    End Sub

    Public Overrides Sub readParamAttributes(isOverwriting As Boolean)
        MyBase.readParamAttributes(isOverwriting)
        ' Only an overwriting read resets the value to defaultValue, so a value loaded earlier
        ' survives a non-overwriting refresh.
        If isOverwriting Then
            mParamValue = mXMLNode.Attribute("defaultValue").Value
        End If

        If Not mXMLNode.Attribute("toolTips") Is Nothing Then
            ' toolTips is optional. Stored newline markers are turned back into real line breaks.
            mToolTips = CStr(mXMLNode.Attribute("toolTips").Value).Replace(NameList.XML_NEW_LINE_CHAR, vbNewLine)
        End If
    End Sub

    ''' <summary>
    ''' currentValue is read after defaultValue, so it wins when both cells are filled: with
    ''' defaultValue "a" and currentValue "b" the result is "b". DBNull cells and missing columns
    ''' leave the earlier value in place.
    ''' </summary>
    Public Overrides Sub readDefaultValue_Settings(row As DataRow)
        MyBase.readDefaultValue_Settings(row)
        If row.Table.Columns.Contains("defaultValue") Then
            If row("defaultValue") IsNot DBNull.Value Then
                mParamValue = row("defaultValue")
            End If
        End If

        If row.Table.Columns.Contains("currentValue") Then
            If row("currentValue") IsNot DBNull.Value Then
                mParamValue = row("currentValue")
            End If
        End If

        If row.Table.Columns.Contains("toolTips") Then
            If row("toolTips") IsNot DBNull.Value Then
                mToolTips = row("toolTips")
            End If
        End If
    End Sub

    Public Overrides Sub writeValue_Setting()
        ' Takes the first "Parameter" row whose name matches. When there is no match, or no
        ' currentValue column, nothing is written.
        Dim row As DataRow = (From p In controller.DataController.settingsManager.Data.Tables("Parameter") Where p.Field(Of String)("name") = mParamName).FirstOrDefault
        If row IsNot Nothing Then
            If row.Table.Columns.Contains("currentValue") Then
                row("currentValue") = mParamValue
            End If
        End If
    End Sub

    Public Overrides Sub createParameterAttributes()
        MyBase.createParameterAttributes()
        ' currentValue is added after the base class attributes.
        paramAttributes.Add(New XAttribute("currentValue", mParamValue))
    End Sub

    ''' <summary>
    ''' Only the currentValue attribute of mXMLNode is updated; xDocType and xDocPath are not used
    ''' here. The document is locked so that parameters sharing it do not write at the same time.
    ''' </summary>
    Public Overrides Sub modifyContent(xDoc As XDocument, xDocType As Integer, xDocPath As String)
        If xDoc Is Nothing Then
            Trace.WriteLine("XML doc is empty! Exiting modifyContent() in " + Me.GetType.FullName)
            Exit Sub
        End If

        SyncLock xDoc
            Try
                If mXMLNode Is Nothing Then
                    Exit Sub
                End If
            Catch ex As Exception
                Trace.WriteLine("Error occurs when retrieving parameter '" + ParamName + "'." + vbNewLine + "Details: " + ex.Message + vbNewLine + "StackTrace: " + ex.StackTrace)
            End Try
            'modify the corresponding attribute.
            If mXMLNode IsNot Nothing Then
                Try
                    ' A missing currentValue attribute throws here, and the error is traced
                    ' instead of being raised to the caller.
                    mXMLNode.Attribute("currentValue").SetValue(mParamValue)
                Catch ex As Exception
                    Trace.WriteLine("Error occurs when modifying parameter '" + ParamName + "'." + vbNewLine + "Details: " + ex.Message + vbNewLine + "StackTrace: " + ex.StackTrace)
                End Try

            End If
        End SyncLock
    End Sub

    Public Overrides Sub writeTxtCaseFile(ByVal fileWrite As IO.StreamWriter)
        MyBase.writeTxtCaseFile(fileWrite)
        fileWrite.WriteLine(mParamValue.ToString)
    End Sub

    Public Overrides Function toCaseFileString() As String 'return the string that will appear on case file
        Return mParamValue
    End Function

    Public Overrides Sub writeInExcel(sheet As Microsoft.Office.Interop.Excel.Worksheet, row As Integer, column As Integer)
        ' Name goes in the given cell and the value in the cell to its right.
        sheet.Cells(row, column) = ParamName
        sheet.Cells(row, column + 1) = getStringValue()
    End Sub

    ''' <summary>
    ''' Copies value, display order, input node and tool tips onto p. Clone relies on this after it
    ''' has set the base flags.
    ''' </summary>
    Public Sub cloneProperties(ByVal p As StringParameter)
        p.mParamValue = Me.mParamValue
        p.mDisplayOrder = Me.mDisplayOrder
        p.mParamInputNode = Me.mParamInputNode
        p.mToolTips = Me.mToolTips
    End Sub

    Public Overrides Function Clone(user As edu.obrelia.zalbemex.modeling.basemodel.AbstractModel) As AbstractParameter
        Dim clonedParam As New StringParameter(user, Me.mParamName)

        clonedParam.mDisplayName = Me.mDisplayName
        clonedParam.mVisible = Me.mVisible
        clonedParam.FlotoolsReport = Me.FlotoolsReport
        clonedParam.mIsOutput = Me.mIsOutput
        clonedParam.mHasResult = Me.mHasResult
        clonedParam.mEnabled = Me.mEnabled
        clonedParam.mIsParametric = Me.mIsParametric
        clonedParam.sFlag = Me.sFlag
        clonedParam.mHasUseInput = Me.mHasUseInput
        ' Records this instance as the source the clone was made from.
        clonedParam.mCloneSample = Me
        clonedParam.mShowInTable = Me.mShowInTable

        cloneProperties(clonedParam)

        Return clonedParam


    End Function

End Class
End Namespace
