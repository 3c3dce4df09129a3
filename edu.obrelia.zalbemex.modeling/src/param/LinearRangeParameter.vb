Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace param
    ''' <summary>
    ''' This class models a parameter that varies over a linear range
    ''' </summary>
    <Serializable>
    Public Class LinearRangeParameter
        Inherits VaryingParameter
        'Models the parameter which has a range with fixed starting and ending values as well as a range increment
        Private mStartValue As Double 'starting value of the parameter
        Private mInterval As Double 'Increment value of the parameter
        ''' <summary>
        ''' A step count of 1 means one increment past the start value.
        ''' </summary>
        Private mStepCount As Integer = 1 'Number of time an increment is made
        Private mEndValue As Double  'Ending value of the parameter
        Private isValid As Boolean = True
        Public Property isValidParam As Boolean
            Get
                Return isValid
            End Get
            Set(value As Boolean)
                isValid = value
            End Set
        End Property

        Public Sub New(ByRef user As AbstractModel, name As String)
            MyBase.New(user, name)

        End Sub
        Public Sub New(ByRef user As AbstractModel, para As AbstractParameter)
            ' Start and end both take the base parameter's current value and the interval is 0,
            ' which gives a single-value range.
            Me.New(user, para, para.getValue(), para.getValue(), 0)
        End Sub
        Public Sub New(ByRef user As AbstractModel, para As AbstractParameter, startV As Double, endV As Double, interval As Double)
            MyBase.New(user, para)
            mStartValue = startV
            mInterval = interval
            mEndValue = endV
        End Sub
        Public Overrides Sub setValue(v As Object, Optional calculate As Boolean = True, Optional checkHardLimit As Boolean = True, Optional checkSoftLimit As Boolean = False, Optional suppressLimitWarnings As Boolean = False)
            ' Sets only the current value. Start, end, interval and step count are untouched and
            ' nothing is validated.
            mCurrentValue = CDbl(v)
            If calculate Then mUser.autoCalculate()
            mUser.setModified(True)
        End Sub
        Public Sub setStartValue(startV As Double, Optional calculate As Boolean = True)
            mStartValue = startV
            ' Validation failures are only logged, so the new value stays even when out of limits.
            ' isValidParam records the outcome.
            tryValidation()
            If calculate Then mUser.autoCalculate()
            mUser.setModified(True)
        End Sub
        ''' <summary>
        ''' For numeric base parameters, validation recomputes the end from start, interval and step
        ''' count, which replaces the value given here.
        ''' </summary>
        Public Sub setEndValue(endV As Double, Optional calculate As Boolean = True)
            mEndValue = endV
            tryValidation()
            If calculate Then mUser.autoCalculate()
            mUser.setModified(True)
        End Sub
        Public Sub setIncremental(interval As Double, Optional calculate As Boolean = True)
            mInterval = interval
            tryValidation()
            If calculate Then mUser.autoCalculate()
            mUser.setModified(True)
        End Sub
        Public Sub setStepCount(value As Integer, Optional calculate As Boolean = True)
            mStepCount = value
            tryValidation()
            If calculate Then mUser.autoCalculate()
            mUser.setModified(True)
        End Sub
        Public Function getStartValue() As Double
            Return mStartValue
        End Function
        Public Function getEndValue() As Double
            Return mEndValue
        End Function
        Public Function getInterval() As Double
            Return mInterval
        End Function
        Public Function getStepCount() As Integer
            Return mStepCount
        End Function
        ''' <summary>
        ''' With a non-zero interval this yields stepCount + 1 values. For example, start 10,
        ''' interval 2 and stepCount 3 give 10, 12, 14, 16.
        ''' </summary>
        Public Overrides Function getValues() As Double()
            Dim steps As Integer = getStepCount()
            If getInterval() = 0 Then
                steps = 0
            Else
                steps = getStepCount() - 1
            End If
            Dim values(steps + 1) As Double 'Model the value in a given format
            'gets the starting value for the array
            For k As Integer = 0 To steps + 1
                values(k) = getStartValue() + k * getInterval()
            Next
            Return values
        End Function
        Public Sub tryValidation()
            Try
                ValidateRange()
            Catch ex As Exception
                Trace.WriteLine(ex.Message, TraceEventType.Warning.ToString)
            End Try

        End Sub
        ''' <summary>
        ''' Only Parameter base parameters are accepted. The start value is checked first, then the
        ''' derived end, both against hard limits in the base parameter's current unit. Any failure
        ''' clears isValidParam, logs the error and throws.
        ''' </summary>
        Public Overrides Sub ValidateRange()
            ' Implements the abstract method
            If TypeOf mParam Is Parameter Then  ' if the dependent parameter is numerical parameter
                Try
                    '' check against hard limits: if the current value does not satisfy the defined constraints,
                    '' an exception will be thrown
                    CType(mParam, Parameter).getValidityAgainstHardLimits(mStartValue, CType(mParam, Parameter).getCurrentUnit, True, False)   'enforcing the valid against the hard limits
                Catch ex As OutOfHardLimitsException
                    isValidParam = False
                    '' log message
                    Trace.WriteLine("Error: While validating start value of " & mParamName & "=" & mStartValue & " found this:" & vbNewLine & ex.Message, TraceEventType.Error.ToString)
                    Throw New Exception("Violation in batch model: " & mParamName)
                End Try
                Try
                    ' The end is derived and not taken as entered. For example, start 10, interval
                    ' 2 and 3 steps give 16.
                    mEndValue = mStartValue + mInterval * mStepCount
                    '' check against hard limits: if the current value does not satisfy the defined constraints,
                    '' an exception will be thrown
                    CType(mParam, Parameter).getValidityAgainstHardLimits(mEndValue, CType(mParam, Parameter).getCurrentUnit, True, False)   'enforcing the valid against the hard limits
                Catch ex As OutOfHardLimitsException
                    isValidParam = False
                    '' log message
                    Trace.WriteLine("Error: While validating end value of " & mParamName & "=" & mEndValue & " found this:" & vbNewLine & ex.Message, TraceEventType.Error.ToString)
                    Throw New Exception("Violation in batch model: " & mParamName)
                End Try
            Else
                isValidParam = False
                Throw New Exception("Violation in batch model >>>Batch model is currently only applied to numerical parameters")
            End If
            ' Reached only when both checks passed.
            isValidParam = True
        End Sub
        Public Overrides Sub createParameterAttributes()
            'override the method
            MyBase.createParameterAttributes() 'call the method of the super class
            ' Create the input attributes for the current parameter
            paramAttributes.Add(New XAttribute(XmlAttrName.xml_attr_startValue, mStartValue.ToString))
            ' The end is saved as computed. On reading, it is used as written whenever a step
            ' counter is also present.
            paramAttributes.Add(New XAttribute(XmlAttrName.xml_attr_endValue, mEndValue.ToString))
            paramAttributes.Add(New XAttribute(XmlAttrName.xml_attr_intervalValue, mInterval.ToString))
            paramAttributes.Add(New XAttribute(XmlAttrName.xml_attr_stepCounter, mStepCount.ToString))
            ' Add a new attribute indicating whether the parameter is visible or invisible in the user interface
            paramAttributes.Add(New XAttribute("isVisible", isVisible.ToString))
        End Sub
        Public Overrides Sub readParamAttributes(isOverwriting As Boolean)
            ' Override the method
            MyBase.readParamAttributes(isOverwriting) 'call the method of the super class
            If mXMLNode Is Nothing Then Exit Sub
            ' Check the existence of the information and initialize the parameter's value
            If mXMLNode.Attribute("unitIndex") IsNot Nothing Then mCurrentUnitIndex = Integer.Parse(mXMLNode.Attribute("unitIndex").Value)
            If mXMLNode.Attribute(XmlAttrName.xml_attr_startValue) IsNot Nothing Then mStartValue = Double.Parse(mXMLNode.Attribute(XmlAttrName.xml_attr_startValue).Value, DataController.DEFAULT_CULTURE.NumberFormat)
            If mXMLNode.Attribute(XmlAttrName.xml_attr_intervalValue) IsNot Nothing Then
                mInterval = Double.Parse(mXMLNode.Attribute(XmlAttrName.xml_attr_intervalValue).Value, DataController.DEFAULT_CULTURE.NumberFormat)
                ' The end is set one interval past the start, for example start 5 and interval 0.5
                ' give 5.5. The step count is not changed. The start is read first so that this
                ' uses the new start.
                mEndValue = mStartValue + 1 * mInterval
            End If
            ' The base parameter is looked up by name in the current case and replaces mParam.
            If mXMLNode.Attribute("baseParameter") IsNot Nothing Then mParam = DataController.getCorrosionCase.getParameter(mXMLNode.Attribute("baseParameter").Value)
        End Sub
        ' Read the input attributes
        Public Overrides Sub readParamInputAttributes()
            MyBase.readParamInputAttributes()
            If mParamInputNode Is Nothing Then Exit Sub
            If mParamInputNode.Attribute("unitIndex") IsNot Nothing Then mCurrentUnitIndex = Integer.Parse(mParamInputNode.Attribute("unitIndex").Value)
            If mParamInputNode.Attribute(XmlAttrName.xml_attr_startValue) IsNot Nothing Then mStartValue = Double.Parse(mParamInputNode.Attribute(XmlAttrName.xml_attr_startValue).Value, DataController.getCorrosionCase.getCultureInfo())
            If mParamInputNode.Attribute(XmlAttrName.xml_attr_endValue) IsNot Nothing Then mEndValue = Double.Parse(mParamInputNode.Attribute(XmlAttrName.xml_attr_endValue).Value, DataController.getCorrosionCase.getCultureInfo())
            If mParamInputNode.Attribute(XmlAttrName.xml_attr_intervalValue) IsNot Nothing Then mInterval = Double.Parse(mParamInputNode.Attribute(XmlAttrName.xml_attr_intervalValue).Value, DataController.getCorrosionCase.getCultureInfo())
            If mParamInputNode.Attribute(XmlAttrName.xml_attr_stepCounter) IsNot Nothing Then
                ' The step count is parsed as a Double and rounded to the nearest integer on
                ' assignment.
                mStepCount = Double.Parse(mParamInputNode.Attribute(XmlAttrName.xml_attr_stepCounter).Value)
            Else
				If mInterval <> 0 Then
                    ' Partial steps are dropped. For example, start 0, end 10 and interval 3 give
                    ' 3 steps.
                    mStepCount = Math.Floor((mEndValue - mStartValue) / mInterval)
                Else 'interval=0, this parameter is of constant type, no step in its range
                    mStepCount = 1   ' set step count=1 
                End If
                ' The end is snapped onto the step grid. In the example above, the end becomes 9.
                mEndValue = mStartValue + mInterval * mStepCount
            End If

        End Sub
        ''' <summary>
        ''' Writes name, start, end and interval. The step count is not written.
        ''' </summary>
        Public Overrides Sub writeInExcel(sheet As Microsoft.Office.Interop.Excel.Worksheet, row As Integer, column As Integer)
            sheet.Cells(row, column) = ParamName
            sheet.Cells(row, column + 1) = getStartValue.ToString
            sheet.Cells(row, column + 2) = getEndValue.ToString
            sheet.Cells(row, column + 3) = getInterval.ToString
        End Sub
		''' <summary>
		''' The clone shares the same base parameter object and keeps a reference back to this
		''' instance. No validation runs while cloning.
		''' </summary>
		Public Overrides Function Clone(user As AbstractModel) As AbstractParameter
			Dim para As New LinearRangeParameter(user, mParamName)
            para.mDisplayName = Me.mDisplayName
            para.mVisible = Me.mVisible
            para.mIsOutput = Me.mIsOutput
            para.mHasResult = Me.mHasResult
            para.mEnabled = Me.mEnabled
            para.mIsParametric = Me.mIsParametric
            para.sFlag = Me.sFlag
            para.mHasUseInput = Me.mHasUseInput
            para.mCloneSample = Me
			para.mShowInTable = Me.mShowInTable
            para.mCurrentValue = Me.mCurrentValue
            para.mParam = Me.mParam
            para.mCurrentUnitIndex = Me.mCurrentUnitIndex
            para.mStartValue = Me.mStartValue
            para.mEndValue = Me.mEndValue
            para.mInterval = Me.mInterval
            para.mStepCount = Me.mStepCount
            Return para
        End Function
    End Class
End Namespace
