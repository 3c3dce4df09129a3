' Holds a two-state (checked or unchecked) model parameter. The state is read from the "isChecked"
' attribute of the parameter's XML node or input node, and written back as "true" or "false".
' setValue is the path that reports a change: it marks the owning model modified, optionally
' recalculates it, notifies listeners and raises optionChanged. The CheckStates property setter
' only stores the state and does none of that. Clone copies the base flags and then uses
' cloneProperties for the tooltip text and display order.
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace param
    ''' <summary>
    ''' This class models a parameter that has two state
    ''' </summary>
    <Serializable>
    Public Class CheckBoxParameter
        Inherits abstractParameter

        Public Delegate Sub optionChangedEventHandler(sender As CheckBoxParameter)
        Public Event optionChanged As optionChangedEventHandler

        'Whether the parameter is checked or not
        Private mCheckState As CheckState
        ''' <summary>
        ''' Tooltip text loaded from the node's "toolTips" attribute, with its stored line-break
        ''' marker already turned into real new lines.
        ''' </summary>
        Private mToolTips As String = ""
        Public Property CheckStates As CheckState
            Get
                Return mCheckState
            End Get
            Set(value As CheckState)
                mCheckState = value
            End Set
        End Property
        Public Property CheckBoxToolTips As String
            Get
                Return mToolTips
            End Get
            Set(value As String)
                mToolTips = value
            End Set
        End Property

        Public Sub New(ByRef user As AbstractModel, name As String)
            MyBase.New(user, name)

        End Sub
        Public Sub New(user As AbstractModel, name As String, check As CheckState)
            Me.New(user, name)
            Me.CheckStates = check
        End Sub
        Public Overrides Sub readParamInputAttributes()
            MyBase.readParamInputAttributes()
            ' The comparison is exact and case-sensitive, so "True" or "1" gives Unchecked.
            If mParamInputNode.Attribute("isChecked").Value = "true" Then
                CheckStates = CheckState.Checked
            Else
                CheckStates = CheckState.Unchecked
            End If
        End Sub
        Public Overrides Sub readParamAttributes(isOverwriting As Boolean)
            MyBase.readParamAttributes(isOverwriting)
            ' The state changes only when the caller asks to overwrite and the attribute exists;
            ' otherwise the current state is kept.
            If isOverwriting And mXMLNode.Attribute("isChecked") IsNot Nothing Then
                If mXMLNode.Attribute("isChecked").Value = "true" Then
                    CheckStates = CheckState.Checked
                Else
                    CheckStates = CheckState.Unchecked
                End If
            End If
            If mXMLNode.Attribute("toolTips") IsNot Nothing Then
				' The stored new-line marker is replaced with vbNewLine so a multi-line tooltip
				' can be kept inside one XML attribute.
				mToolTips = mXMLNode.Attribute("toolTips").Value.Replace(NameList.XML_NEW_LINE_CHAR, vbNewLine)
			End If

		End Sub
        Public Overrides Sub createParameterAttributes()
            MyBase.createParameterAttributes()
            paramAttributes.Add(New XAttribute("isChecked", If(CheckStates = CheckState.Checked, "true", "false")))
        End Sub
        Public Overrides Sub notifyListeners(msg As String)
            ' The base class gets the state name, for example "Checked", instead of msg.
            MyBase.notifyListeners(CheckStates.ToString)
            If Me.mValueChangeListeners IsNot Nothing Then
                For Each l In mValueChangeListeners
                    If TypeOf l Is observer.OptionChangeListener Then
                        CType(l, observer.OptionChangeListener).onOptionChange(CheckStates.ToString, CheckStates)
                    End If
                Next
            End If
        End Sub
        Public Overrides Sub setValue(v As Object, Optional calculate As Boolean = True, Optional checkHardLimit As Boolean = True, Optional checkSoftLimit As Boolean = False, Optional suppressLimitWarnings As Boolean = False)
			' v is compared as an integer against the enum, so only a real change stores the
			' value, marks the model modified, recalculates and notifies listeners.
			If mCheckState <> CType(v, Integer) Then
				'Change to a new state. By default, the state is Unchecked
				mCheckState = v
				If mUser IsNot Nothing Then mUser.setModified(True)
                If calculate AndAlso mUser IsNot Nothing Then mUser.autoCalculate()
                notifyListeners("")
            End If
            ' Raised on every call, including when the state did not change.
            RaiseEvent optionChanged(Me)
        End Sub
		Public Overrides Function getValue() As Object
			Return mCheckState
		End Function
		Public Overrides Function getStringValue() As String
			Return mCheckState.ToString
		End Function
		Public Overrides Sub writeInExcel(sheet As Microsoft.Office.Interop.Excel.Worksheet, row As Integer, column As Integer)
            sheet.Cells(row, column) = mParamName
            sheet.Cells(row, column + 1) = mCheckState.ToString

        End Sub
        ''' <summary>
        ''' Copies only the display order and tooltip, so Clone can add them after copying the base
        ''' fields.
        ''' </summary>
        Public Sub cloneProperties(p As CheckBoxParameter)
            p.DisplayOrder = Me.DisplayOrder
            p.mToolTips = Me.mToolTips
        End Sub
		Public Overrides Function Clone(user As AbstractModel) As AbstractParameter
            Dim para As New CheckBoxParameter(user, mParamName)
            para.CheckStates = mCheckState
            para.mDisplayName = Me.mDisplayName
            para.mVisible = Me.mVisible
            para.mIsOutput = Me.mIsOutput
            para.mHasResult = Me.mHasResult
            para.mEnabled = Me.mEnabled
            para.mIsParametric = Me.mIsParametric
            para.sFlag = Me.sFlag
            para.mHasUseInput = Me.mHasUseInput
            ' Records this instance as the source the copy was made from.
            para.mCloneSample = Me
			para.mShowInTable = Me.mShowInTable
            cloneProperties(para)
			Return para
		End Function

    End Class
End Namespace
