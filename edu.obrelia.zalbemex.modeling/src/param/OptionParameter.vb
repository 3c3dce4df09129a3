Imports System.Reflection
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports Microsoft.Office.Interop.Excel

Namespace param
<System.Serializable()>
Public Class OptionParameter
    Inherits AbstractParameter
    Implements observer.ParameterValueChangeListener

    ''' <summary>
    ''' mOptions holds all options, and mOptionEnabled is a flag array parallel to it. mCurrentIndex
    ''' indexes all options, including disabled ones.
    ''' </summary>
    Private mOptions() As String
    Private mOptionEnabled() As Boolean
    Private mCurrentIndex As Integer
    Private mToolTips As String = ""

    ''' <summary>
    ''' Values of the corrosion model's SIMULATION_MODE option: GREY_BOX is its first option, the
    ''' flow calculation without corrosion rates.
    ''' </summary>
    Public Enum simulationMode
        GREY_BOX = 0
    End Enum

    Public Sub New(ByRef user As AbstractModel, ByVal name As String)
        MyBase.New(user, name)
    End Sub

    Public Sub New(user As AbstractModel, name As String, options As String())
        Me.New(user, name)
        Me.setOptions(options)
    End Sub

    Public Sub New(user As AbstractModel, options As String())
        Me.New(user, "Options", options)
    End Sub

    ''' <remarks>This is the actual index of the option out of ALL the options, including disabled ones</remarks>
    Public Function getOptionIndex() As Integer
        ' This turns the all-options index into an index among the enabled options. Example: A,B,C
        ' with B disabled and C current gives 1. It gives -1 if the current option is disabled.
        Return Array.IndexOf(getOptions(), mOptions(mCurrentIndex))
    End Function

    Public Function getOptions() As String()

        ' Array.IndexOf finds the first occurrence, so repeated option texts all use the flag of
        ' the first one.
        Return mOptions.Where(Function(o) mOptionEnabled(Array.IndexOf(mOptions, o))).ToArray()

    End Function

    Public Function getAllOptions() As String()
        Return mOptions
    End Function

    Public Sub setOption(opt As Integer)

        ' opt counts only enabled options. Example: A,B,C with B disabled and opt = 1 stores 2.
        ' Listeners are not notified here.
        mCurrentIndex = Array.IndexOf(mOptions, getOptions()(opt))

    End Sub

    Public Sub setOptions(opts As String())
        mOptions = opts
        ' There is one flag per option, and all start enabled. The current index goes back to 0
        ' and reset listeners are told.
        ReDim mOptionEnabled(opts.Length - 1)
        For i = 0 To mOptionEnabled.Length - 1
            mOptionEnabled(i) = True
        Next
        mCurrentIndex = 0
        notifyOptionsResetListeners()
    End Sub

    Public Sub setOptionEnabled(optionIndex As Integer, Optional enable As Boolean = True)

        mOptionEnabled(optionIndex) = enable
        notifyOptionsResetListeners()
    End Sub

    Public Sub setOptionEnabled(optiontext As String, Optional enable As Boolean = True)

        ' Text not found in mOptions gives index -1, which throws IndexOutOfRangeException.
        mOptionEnabled(Array.IndexOf(mOptions, optiontext)) = enable
        notifyOptionsResetListeners()
    End Sub

    ''' <summary>
    ''' The setter stores the value without checking that it is enabled and without notifying
    ''' anyone.
    ''' </summary>
    Public Property CurrentOption() As Integer
        Get
            Return mCurrentIndex
        End Get
        Set(ByVal value As Integer)
            mCurrentIndex = value
        End Set
    End Property

    Public Property OptionParamToolTips() As String
        Get
            Return mToolTips
        End Get
        Set(ByVal value As String)
            mToolTips = value
        End Set
    End Property

    'display the case remarks
    Public Overrides Function toCommentsString() As String
        Return ParamName
    End Function

    Public Overrides Sub readParamInputAttributes()
        MyBase.readParamInputAttributes()
        ' The saved currentSelection counts only enabled options, as written by
        ' createParameterAttributes. It is converted back to an index among all options; one
        ' out of their range keeps the current option.
        Dim sel As Integer = Integer.Parse(mParamInputNode.Attribute("currentSelection").Value)
        If sel >= 0 AndAlso sel < getOptions().Length Then mCurrentIndex = Array.IndexOf(getAllOptions(), getOptions()(sel))
    End Sub

    Public Overrides Sub readParamAttributes(ByVal isOverwriting As Boolean)
        MyBase.readParamAttributes(isOverwriting)

        'Magic: Overwrite the value of 'defaultSelection' which was defined in the base model XML file
        'such that it includes the tier 2 values given by the user in the tier 1 model XML file. Note
        'that the base model XML file is gospel for the list of parameters in the model, so parameters
        'given by the user in their model XML file which do not appear in the base model XML file
        'will be ignored.
        If isOverwriting And mXMLNode.Attribute("defaultSelection") IsNot Nothing Then
            ' defaultSelection is used directly as an index among all options.
            mCurrentIndex = Integer.Parse(mXMLNode.Attribute("defaultSelection").Value)
        End If

        ''output = character string, parameter, parameter index, internal agent parameters, all options
        Dim f As FieldInfo = Type.GetType(globalresources.NameList.getAssemblyName()).GetField(mXMLNode.Attribute("options").Value)
        mOptions = f.GetValue(Nothing)

        'if number of options change, will have to redefine the option enabled values
        ReDim mOptionEnabled(mOptions.Length - 1)
        For i = 0 To mOptionEnabled.Length - 1
            mOptionEnabled(i) = True
        Next

        If mXMLNode.Attribute("toolTips") IsNot Nothing Then _
            mToolTips = mXMLNode.Attribute("toolTips").Value.Replace(globalresources.NameList.XML_NEW_LINE_CHAR, vbNewLine)

    End Sub

    Public Overrides Sub readDefaultValue_Settings(row As DataRow)
        MyBase.readDefaultValue_Settings(row)
        If row.Table.Columns.Contains("defaultSelection") Then
            ' A DBNull cell leaves the current index unchanged. The value is an index among all
            ' options.
            If row("defaultSelection") IsNot DBNull.Value Then mCurrentIndex = Integer.Parse(row("defaultSelection"))
        End If
        If row.Table.Columns.Contains("currentSelection") AndAlso row("currentSelection") IsNot DBNull.Value Then mCurrentIndex = Integer.Parse(row("currentSelection"))

        If row.Table.Columns.Contains("options") Then
            If row("options") IsNot DBNull.Value Then
                ''output = character string, parameter, parameter index, internal agent parameters, all options
                Dim f As FieldInfo = Type.GetType(globalresources.NameList.getAssemblyName()).GetField(CStr(row("options")))
                mOptions = f.GetValue(Nothing)
            End If
        End If

        'if number of options change, will have to redefine the option enabled values
        ReDim mOptionEnabled(mOptions.Length)
        For i = 0 To mOptionEnabled.Length - 1
            mOptionEnabled(i) = True
        Next

        If row.Table.Columns.Contains("toolTips") Then
            If row("toolTips") IsNot DBNull.Value Then mToolTips = CStr(row("toolTips"))
        End If
    End Sub

    Public Overrides Sub writeValue_Setting()
        ' This writes the index among all options, while the XML attribute stores the index among
        ' enabled options. Only the first row with a matching name is updated. No row or no
        ' currentSelection column means nothing is written.
        Dim query = From p In controller.DataController.settingsManager.Data.Tables("Parameter")
                    Where p.Field(Of String)("name") = mParamName
                    Select p

        If query IsNot Nothing Then
            Dim setting As DataRow = query.FirstOrDefault()
            If setting IsNot Nothing Then
                If setting.Table.Columns.Contains("currentSelection") Then setting("currentSelection") = mCurrentIndex
            End If
        End If
    End Sub

    Public Overrides Sub createParameterAttributes()
        MyBase.createParameterAttributes()
        ' This is the reverse of the conversion in readParamInputAttributes.
        paramAttributes.Add(New XAttribute("currentSelection", Array.IndexOf(getOptions(), getAllOptions()(mCurrentIndex))))
    End Sub

    Public Overrides Sub notifyListeners(msg As String)
        'always call base namesake method
        MyBase.notifyListeners("")
        If mValueChangeListeners Is Nothing Then Exit Sub
        For Each o As observer.IListener In mValueChangeListeners
            ' A listener that implements both interfaces gets both callbacks.
            If TypeOf o Is observer.OptionChangeListener Then
                CType(o, observer.OptionChangeListener).onOptionChange(ParamName, mCurrentIndex)
            End If
            If TypeOf o Is observer.ParameterValueChangeListener Then
                CType(o, observer.ParameterValueChangeListener).onParamValueChanged(Me)
            End If
        Next
    End Sub

    Public Sub notifyOptionsResetListeners()
        If mValueChangeListeners Is Nothing Then Exit Sub
        For Each o As observer.IListener In mValueChangeListeners
            If TypeOf o Is observer.OptionsResetListener Then
                CType(o, observer.OptionsResetListener).onOptionsReset()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Set value for Option. If v is a String then its index among all options is used
    ''' </summary>
    ''' <param name="calculate">true if referred parameters should be calculated automatically</param>
    Public Overrides Sub setValue(v As Object, Optional calculate As Boolean = True, Optional checkHardLimit As Boolean = True, Optional checkSoftLimit As Boolean = False, Optional suppressLimitWarnings As Boolean = False)
        ' Text that matches no option becomes -1.
        If TypeOf (v) Is String Then
            'assume if a string is given, that a string value should always be matched to the options types
            ' not options values (Example 1/2/3 versus True/False)
            v = Array.IndexOf(getAllOptions(), v)
        End If
        Dim prevValue As Integer = mCurrentIndex
        ' Setting the index already current skips the enabled check. The consistency check,
        ' modified flag, calculation and notifications still run.
        If Not CInt(v) = mCurrentIndex Then
            If Not mOptionEnabled(CInt(v)) Then
                Throw New basemodel.MulticorpException(getStringValue() + " is not a valid option, so cannot be set")
            End If
            mCurrentIndex = CInt(v)
        End If
        ' If the model rejects the combination, the previous index is restored. The model is not
        ' marked modified and nobody is notified.
        If Not mUser.areOptionsConsistent() Then
            Trace.WriteLine("WARNING: Chosen option " + mOptions(mCurrentIndex) + " is only available in " +
            "MULTICORP™ and is currently disabled. To unlock this option, please contact support@vendor.example", TraceEventType.Warning.ToString())
            mCurrentIndex = prevValue
            Exit Sub
        End If
        mUser.setModified(True)
        If calculate Then
            mUser.autoCalculate()
        End If
        ' The event carries the requested index and the text of the option now current.
        RaiseEvent optionChanged(CInt(v), getStringValue)
        notifyListeners("")
    End Sub

    Public Overrides Function getValue() As Object
        Return getIntegerValue()
    End Function

    Public Overrides Function getIntegerValue() As Integer
        Return mCurrentIndex
    End Function

    Public Overrides Function getStringValue() As String
        Return mOptions(mCurrentIndex)
    End Function

    Public Overrides Sub writeTxtCaseFile(fileWrite As IO.StreamWriter)
        MyBase.writeTxtCaseFile(fileWrite)
        ' The case file stores the index among all options, after the base output.
        fileWrite.WriteLine(mCurrentIndex.ToString)
    End Sub

    Public Overrides Function toCaseFileString() As String
        Return mCurrentIndex.ToString()
    End Function

    Public Overrides Sub writeInExcel(sheet As Worksheet, row As Integer, column As Integer)
        sheet.Cells(row, column) = mParamName
        sheet.Cells(row, column + 1) = getStringValue()
    End Sub


    Public Sub cloneProperties(p As OptionParameter)
        ' The constructor's setOptions call in Clone resets the index and flags. Copying them here
        ' restores this parameter's state.
        p.mCurrentIndex = mCurrentIndex 'set current index of current clone not original
        p.mOptions = mOptions
        ' Both arrays are shared with the clone, so enabling or disabling an option in one affects
        ' the other.
        p.mOptionEnabled = mOptionEnabled
        p.DisplayOrder = DisplayOrder
        p.mParamInputNode = mParamInputNode
        p.mToolTips = mToolTips
    End Sub


    Public Overrides Function Clone(user As AbstractModel) As AbstractParameter
        Dim newParam As New OptionParameter(user, mParamName, mOptions)
        newParam.mDisplayName = mDisplayName
        newParam.mVisible = mVisible
        newParam.mIsOutput = mIsOutput
        newParam.mHasResult = mHasResult
        newParam.mEnabled = mEnabled
        newParam.mIsParametric = mIsParametric
        newParam.sFlag = sFlag
        newParam.mHasUseInput = mHasUseInput
        newParam.mCloneSample = Me
        newParam.mShowInTable = mShowInTable
        cloneProperties(newParam)
        Return newParam
    End Function

    Public Event optionChanged(ByVal optIndx As Integer, ByVal optTxt As String)

    Public Sub markOutOfSoftLimits(resultOfCheck As String) Implements observer.ParameterValueChangeListener.markOutOfSoftLimits
    End Sub
    Public Sub onParamValueChanged(ByRef sender As AbstractParameter) _
        Implements observer.ParameterValueChangeListener.onParamValueChanged
    End Sub
End Class
End Namespace
