' Models a numeric parameter of a model that knows its units: the value is kept in the parameter's
' base unit, while a list of display units, a current unit index and an optional unit-system name
' decide how it is shown and typed in. Input goes through setValue, which converts from a display
' unit and refuses values outside the hard limits by throwing OutOfHardLimitsException. On a
' change it saves the old value, lets the owning model recalculate and notifies listeners. Soft
' limits only produce a warning text, a flag and marks on listeners. A parameter may depend on
' another, registering as that parameter's listener so its stored value and conversions follow the
' other's value. Definitions are read from XML nodes or settings rows, and values are written to
' case files, XML attributes, settings tables and worksheets.
Imports System.Globalization
Imports System.Reflection
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.globalization
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.util.units
Imports Microsoft.Office.Interop

Namespace param
    ''' <summary>
    ''' Marked serializable; serializing a Parameter also walks its fields, such as the units array,
    ''' the related-parameter name list and the varying parameter object.
    ''' </summary>
    <Serializable()> _
    Public Class Parameter
        Inherits AbstractParameter
        Implements ParameterValueChangeListener, IUnitSystemListener

        ''' <summary>
        ''' When a model is given, the parameter keeps it as its user and adds itself to that
        ''' model's parameter list, so construction has that registration as a side effect. With
        ''' Nothing the parameter stays unowned, and members that go through mUser, such as
        ''' getDependingParam and the Double overload of setValue, then need a user set some other
        ''' way.
        ''' </summary>
        Public Sub New(ByRef user As AbstractModel, ByVal name As String)
            MyBase.New(user, name)

            If user IsNot Nothing Then
                mUser = user
                mUser.addParameter(Me)
            End If
        End Sub

        ''' <summary>
        ''' Sets the base unit and opens the soft range to the whole Double range; the hard limits
        ''' keep their field defaults, which are also the whole range.
        ''' </summary>
        Public Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit)
            Me.New(model, name)
            mParameterBaseUnit = baseUnit
            mLowerBound = Double.MinValue
            mUpperBound = Double.MaxValue
        End Sub

        ''' <summary>
        ''' Adds the display units offered by the editor; the current unit index stays 0, so the
        ''' first entry is the initial display unit.
        ''' </summary>
        Public Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit, ByVal units As Unit())
            Me.New(model, name, baseUnit)
            mParameterUnits = units
        End Sub


        ''' <summary>
        ''' Soft limits given here are in the base unit, since every comparison is made against the
        ''' stored base-unit value.
        ''' </summary>
        Public Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit, ByVal low As Double, ByVal up As Double)
            Me.New(model, name, baseUnit)
            mLowerBound = low
            mUpperBound = up
        End Sub

        ''' <summary>
        ''' The initial value is in the base unit and is stored directly, with no limit check,
        ''' recalculation or notification.
        ''' </summary>
        Public Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit, ByVal low As Double, ByVal up As Double, ByVal defualt_value As Double)
            Me.New(model, name, baseUnit, low, up)
            mParamValue = defualt_value
        End Sub

        ''' <summary>
        ''' fm is the significant-digit count as text, later turned into a number for
        ''' getProperDisplayOfDouble; for example "3" shows 2.5 as 2.500.
        ''' </summary>
        Public Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit, ByVal low As Double, ByVal up As Double, ByVal value As Double, ByVal units As Unit(), ByVal fm As String)
            Me.New(model, name, baseUnit, low, up, value)
            mParameterUnits = units
            mSigDigits = fm
        End Sub

        Public Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit, ByVal low As Double, ByVal up As Double, ByVal value As Double, ByVal units As Unit())
            Me.New(model, name, baseUnit, low, up, value)
            mParameterUnits = units
        End Sub

        ''' <summary>
        ''' Makes this parameter depend on related_para: the name is kept so the parameter can be
        ''' looked up again through the model's case, and this instance registers as a listener, so
        ''' onParamValueChanged runs whenever related_para announces a change.
        ''' </summary>
        Public Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit, ByVal low As Double, ByVal up As Double,
                       ByVal value As Double, ByVal units As Unit(), ByVal related_para As Parameter)
            Me.New(model, name, baseUnit, low, up, value, units)
            mDependingParamName = related_para.ParamName
            related_para.registerListener(Me)
        End Sub

        ''' <summary>
        ''' Currently displayed unit index in a parameter editor's combo-box
        ''' </summary>
        Public Property CurrentUnitIndex() As Integer
            Get
                Return mCurrentUnitIndex
            End Get
            Set(ByVal value As Integer)
                mCurrentUnitIndex = value
            End Set
        End Property

        ''' <summary>
        ''' Setting the tool tip also passes the new text on to the tool-tip listeners of the base
        ''' class.
        ''' </summary>
        Public Property ParamToolTips() As String
            Get
                Return mToolTips
            End Get
            Set(ByVal value As String)
                mToolTips = value
                Me.notifyToolTipChangeListener(value)
            End Set
        End Property

        ''' <summary>
        ''' Value held just before the last change made by a setValue overload; a dependent
        ''' parameter reads it in onParamValueChanged to undo the conversion that used the old
        ''' value.
        ''' </summary>
        Public ReadOnly Property OldValue() As Double
            Get
                Return mOldValue
            End Get
        End Property

        ''' <summary>
        ''' Flag and companion object for varying runs; within this class they are only stored and
        ''' returned, through IsForVarying and VaryingParameter.
        ''' </summary>
        Protected mIsVarying As Boolean = False
        Protected mVaryingParam As VaryingParameter

        Public Property IsForVarying() As Boolean
            Get
                Return mIsVarying
            End Get
            Set(isVarying As Boolean)
                mIsVarying = isVarying
            End Set
        End Property

        Public Property VaryingParameter() As VaryingParameter
            Get
                Return mVaryingParam
            End Get
            Set(varyingParam As VaryingParameter)
                mVaryingParam = varyingParam
            End Set
        End Property

        ''' <summary>
        ''' Raw access to the base-unit value: unlike setValue it skips conversion, limit checks,
        ''' recalculation, the modified flag and listener notification.
        ''' </summary>
        Public Property value() As Double
            Set(ByVal value As Double)
                mParamValue = value
            End Set
            Get
                Return mParamValue
            End Get
        End Property

        ''' <summary>
        ''' True when the base unit has a non-empty name; the base unit must be set, since the name
        ''' is read from it. Decides whether the toCommentsString overloads add a unit.
        ''' </summary>
        Public ReadOnly Property hasUnit As Boolean
            Get
                Return Not getParameterBaseUnit.getName.Equals("")
            End Get
        End Property

        ''' <summary>
        ''' Name of a property on the selected unit system that yields this parameter's unit; empty
        ''' means the parameter does not follow unit-system changes.
        ''' </summary>
        Dim mUnitSystemName As String = ""
        Public Property UnitSystemName As String
            Get
                Return mUnitSystemName
            End Get
            Private Set(value As String)
                ' A name is accepted only if the selected unit system has a readable member of
                ' that name returning a unit; otherwise the name is reset to empty and an error is
                ' traced.
                If checkUnitSystemNameExists(value) Then
                    mUnitSystemName = value
                    If mUnitSystemName <> "" Then
                        ' Registering lets onUnitSystemChange move the display unit when the user
                        ' switches unit systems.
                        UnitSystem.registerListener(Me)
                        ' Moves the display index to the unit the unit system gives for this
                        ' parameter; Array.IndexOf finds it in mParameterUnits by Equals.
                        mCurrentUnitIndex = Array.IndexOf(mParameterUnits, getUnitSystemUnit())
                    End If
                Else
                    mUnitSystemName = ""
                    Trace.WriteLine("UnitSystem unit" & value & "does not exist.", TraceEventType.Error.ToString)
                End If

            End Set
        End Property

        ''' <summary>
        ''' Return whether a unit name for the UnitSystem is set
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property HasUnitSystemName As Boolean
            Get
                Return mUnitSystemName <> ""
            End Get
        End Property

        ''' <summary>
        ''' CallByName performs a late-bound property get on the selected unit system; any failure,
        ''' such as no member of that name or a result that is not a Unit, yields False, as does a
        ''' Nothing result.
        ''' </summary>
        Private Function checkUnitSystemNameExists(ByVal name As String) As Boolean

            Try
                Dim obj As Unit = CallByName(UnitSystem.SelectedUnitSystem, name, CallType.Get)
                Return obj IsNot Nothing
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Base-unit value, with no conversion to the display unit.
        ''' </summary>
        Public Overrides Function getDoubleValue() As Double
            Return mParamValue
        End Function

        ''' <summary>
        ''' CInt rounds halves to even: 2.5 gives 2 and 3.5 gives 4; a value outside the Integer
        ''' range raises OverflowException.
        ''' </summary>
        Public Overrides Function getIntegerValue() As Integer
            Return CInt(mParamValue)
        End Function

        Public Function getHardUpperLimit() As Double
            Return mHardUpperBound
        End Function

        ''' <summary>
        ''' Sets a value already expressed in the base unit. The hard-limit test runs before
        ''' anything is stored, so an out-of-range value throws OutOfHardLimitsException to the
        ''' caller and leaves the parameter unchanged. Inputs are stored only when different, after
        ''' which the model recalculates, is marked modified and listeners hear of it; outputs are
        ''' stored and announced even when the value is equal.
        ''' </summary>
        Public Overloads Overrides Sub setValue(value As Object, Optional calculate As Boolean = True, Optional checkHardLimit As Boolean = True,
                                                Optional checkSoftLimit As Boolean = False, Optional suppressLimitWarnings As Boolean = False)

            ' The instance switch wins over the argument: a parameter whose CheckHardLimit is
            ' False is not hard-checked here, whatever the caller passes, and a breach is only
            ' traced as a warning.
            If Me.CheckHardLimit = False Then
                checkHardLimit = False
            End If

            getValidityAgainstHardLimits(value, mParameterBaseUnit, checkHardLimit, suppressLimitWarnings)

            ' The Object is converted to Double implicitly, as it already was for the hard-limit
            ' call; a value that cannot convert throws before anything changes.
            Dim mValue As Double = value

            ' Output parameters take the value unconditionally and announce it, so result views
            ' refresh; HasResult records that a result is present.
            If IsOutput Then
                mParamValue = mValue
                notifyListeners("")
                If IsOutput Then
                    HasResult = True
                End If
            Else
                ' Exact Double equality: an unchanged input causes no recalculation, no modified
                ' flag and no notification.
                If mValue = mParamValue Then
                    ' no changes
                Else
                    Try
                        ' The old value is saved before the overwrite so the Catch below can
                        ' restore it and dependents can read OldValue.
                        mOldValue = mParamValue
                        mParamValue = mValue

                        ' Recalculation runs with the new value already stored, so the model
                        ' computes with it.
                        If (calculate) Then
                            If mUser IsNot Nothing Then mUser.autoCalculate()
                        End If

                        If User IsNot Nothing Then
                            User.setModified(True)
                        End If

                        notifyListeners("")

                    Catch e As OutOfHardLimitsException
                        ' If recalculation, marking or notification raises
                        ' OutOfHardLimitsException, the error is traced, the previous value
                        ' restored, the model recalculated again when requested and listeners
                        ' told, so what they show matches the restored value.
                        Trace.WriteLine("Can not change value of " & mParamName & " to " & mValue & " because: " & vbCrLf & e.Message, TraceEventType.Error.ToString)
                        mParamValue = mOldValue
                        If calculate Then
                            If mUser IsNot Nothing Then
                                mUser.autoCalculate()
                            End If
                        End If
                        notifyListeners("")
                    End Try
                End If
            End If

            'checking the soft limit when checkSoftLimit= true
            Dim softLimitCheckMessage As String = getValidityAgainstSoftLimits(value, If(mParameterUnits?(0), mParameterBaseUnit), suppressLimitWarnings)
            ' The soft check above runs on every call, refreshing OutofSoftLimit and the listener
            ' marks; checkSoftLimit only decides whether its text is traced. Bounds there are
            ' compared in the base unit, and the unit passed only formats the message: the first
            ' display unit, or the base unit when no display units exist.
            If checkSoftLimit = True Then
                If softLimitCheckMessage.Length > 0 And Not suppressLimitWarnings Then
                    Trace.WriteLine(softLimitCheckMessage, TraceEventType.Warning.ToString)
                End If
            End If

        End Sub

        ''' <summary>
        ''' set parameter value using the current display unit
        ''' </summary>
        ''' <param name="value"></param>
        ''' <param name="currentUnit"></param>
        ''' <remarks></remarks>
        Public Overloads Sub setValue(ByVal value As Double, ByVal currentUnit As Unit, Optional ByVal calculate As Boolean = True, Optional ByVal checkLimit As Boolean = True)

            ' Sets a value typed in a display unit. As in the other overload, a parameter whose
            ' CheckHardLimit is False turns a hard-limit breach into a traced warning.
            If Me.CheckHardLimit = False Then
                checkLimit = False
            End If

            ' not take consideration of the degree of dissociation
            Dim mValue As Double
            ' Three paths to the base unit: a MolPerLiter unit needs a molecular weight, other
            ' units convert directly, and a dependent parameter hands the related parameter's
            ' value to the conversion.
            If Me.getDependingParam Is Nothing Then
                ' molecular_weight is Shared on MolPerLiter, so it is loaded from WaterSpecs by
                ' this parameter's name right before converting; another parameter may have left
                ' its own weight there.
                If TypeOf currentUnit Is MolPerLiter Then
                    ' molecular_weight is actually changed for the unit object, thus the unit of other parameter molar concentration 
                    MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight(Me.ParamName)
                    mValue = DirectCast(currentUnit, MolPerLiter).convertTo(value, mParameterBaseUnit)
                Else
                    mValue = mParameterBaseUnit.convertFrom(value, currentUnit)
                End If
            Else
                ' The related parameter's base-unit value is read at call time, so which value it
                ' holds when this runs changes the result.
                mValue = mParameterBaseUnit.convertFrom(value, currentUnit, getDependingParam.getDoubleValue)
            End If
            ' The base-unit value is compared with the hard limits, and currentUnit only shows the
            ' limits in the user's unit; an exception here leaves the stored value untouched.
            getValidityAgainstHardLimits(mValue, currentUnit, checkLimit)

            If mValue = mParamValue Then
                ' No changes
            Else
                Try
                    mOldValue = mParamValue
                    mParamValue = mValue
                    ' This overload needs an owning model: recalculation and the modified flag go
                    ' straight to mUser.
                    If calculate Then
                        mUser.autoCalculate()
                    End If

                    mUser.setModified(True)
                    notifyListeners("")

                Catch e As OutOfHardLimitsException
                    Trace.WriteLine(e.Message, TraceEventType.Error.ToString)
                    ' Restore path, as in the other overload: the old value is put back,
                    ' recalculation repeated when requested and listeners notified.
                    mParamValue = mOldValue
                    If calculate Then mUser.autoCalculate()
                    notifyListeners("")
                End Try

                ' Outputs get HasResult; inputs mark the owning model modified when there is one.
                If IsOutput Then
                    'not setting modified flag if IsOutput= True
                    HasResult = True
                Else
                    If mUser IsNot Nothing Then
                        mUser.setModified(True)
                    End If
                End If

            End If

        End Sub

        ''' <summary>
        ''' this function is used to calculate the value to be passed to setParamValue in
        ''' Data Controller;
        ''' setParamValue does not check the bounds for the degree of the dissociation.
        ''' </summary>
        ''' <param name="value"></param>
        ''' <param name="currentUnit"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function convertToPramaValue(ByVal value As Double, ByVal currentUnit As Unit, Optional isIntervalValue As Boolean = False) As Double

            ' Same conversion as setValue(Double, Unit) without storing anything, so callers get
            ' the base-unit number to pass on; the only side effect is the Shared MolPerLiter
            ' weight. isIntervalValue reaches only the plain conversion branch.
            If Me.getDependingParam Is Nothing Then
                If TypeOf currentUnit Is MolPerLiter Then
                    MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight(Me.ParamName)
                    Return DirectCast(currentUnit, MolPerLiter).convertTo(value, mParameterBaseUnit)
                Else
                    Return mParameterBaseUnit.convertFrom(value, currentUnit, isIntervalValue)
                End If
            Else
                Return mParameterBaseUnit.convertFrom(value, currentUnit, getDependingParam.getDoubleValue)
            End If

        End Function

        ''' <summary>
        ''' Message-returning form of the hard-limit check: it never throws, gives an empty string
        ''' when the base-unit value lies within the hard limits, and otherwise the formatted
        ''' ERR_OUT_OF_HARD_LIMITS text in currentUnit.
        ''' </summary>
        Public Function getValidityAgainstHardLimitsOld(ByVal value As Double, ByVal currentUnit As Unit) As String

            Dim minVal As Double
            Dim maxVal As Double
            Dim displayVal As Double

            If value < mHardLowerBound Or value > mHardUpperBound Then

                ' Limits are converted for display by plain unit conversion when there is no
                ' related parameter or when currentUnit has the base unit's unit type; otherwise
                ' the unit type converts with the related parameter's value as an extra input.
                If getDependingParam() Is Nothing Or currentUnit.getUnitType.Equals(mParameterBaseUnit.getUnitType) Then
                    minVal = currentUnit.convertFrom(mHardLowerBound, mParameterBaseUnit)
                    maxVal = currentUnit.convertFrom(mHardUpperBound, mParameterBaseUnit)
                    displayVal = currentUnit.convertFrom(value, mParameterBaseUnit)
                Else
                    ' convert by reverting degree of dissociation
                    minVal = currentUnit.getUnitType.convertFrom(mHardLowerBound, mParameterBaseUnit, currentUnit, getDependingParam.getDoubleValue)
                    maxVal = currentUnit.getUnitType.convertFrom(mHardUpperBound, mParameterBaseUnit, currentUnit, getDependingParam.getDoubleValue)
                    displayVal = currentUnit.getUnitType.convertFrom(value, mParameterBaseUnit, currentUnit, getDependingParam.getDoubleValue)
                End If

                ' Message arguments in order: name, value, lower limit, unit, upper limit, unit.
                Return String.Format(Messages.ERR_OUT_OF_HARD_LIMITS, ParamName, displayVal.ToString, minVal.ToString,
                                     currentUnit.ToString, maxVal.ToString, currentUnit.ToString)
            End If
            Return ""

        End Function

        ''' <summary>
        ''' Checks if the given parameter value(in given unit) is "within" the hard limits
        ''' by converting the given value and hard limit to the base unit of the parameter and generating exceptions.
        '''To account for the potential error caused by conversion, limit/error check need to be off by placing a "if" statement.
        ''' </summary>
        ''' <param name="value"></param>
        ''' <param name="currentUnit"></param>
        ''' <returns>true if valid, otherwise throw exceptions if error is to be generated.</returns>
        Public Function getValidityAgainstHardLimits(ByVal value As Double, ByVal currentUnit As Unit, Optional checkLimit As Boolean = True,
                                                     Optional supressLimitWarning As Boolean = False) As Boolean

            ' Example: hard limits 0 and 100 in the base unit and value 120. The value is outside,
            ' so with checkLimit True an OutOfHardLimitsException carries the value and both
            ' limits converted to currentUnit; with checkLimit False and warnings not suppressed,
            ' the same numbers are traced as a warning and True is returned.
            Dim minVal As Double
            Dim maxVal As Double
            Dim displayVal As Double

            ' The comparison is made in the base unit, so value must already be converted. With
            ' the defaults Double.MinValue and Double.MaxValue every finite value passes, and NaN
            ' passes because both comparisons are False.
            If value < mHardLowerBound Or value > mHardUpperBound Then

                ' These conversions serve only the message and run only once a breach is found.
                If getDependingParam() Is Nothing Or currentUnit.getUnitType.Equals(mParameterBaseUnit.getUnitType) Then
                    minVal = currentUnit.convertFrom(mHardLowerBound, mParameterBaseUnit)
                    maxVal = currentUnit.convertFrom(mHardUpperBound, mParameterBaseUnit)
                    displayVal = currentUnit.convertFrom(value, mParameterBaseUnit)
                Else
                    ' convert by reverting degree of dissociation
                    minVal = currentUnit.getUnitType.convertFrom(mHardLowerBound, mParameterBaseUnit, currentUnit, getDependingParam.getDoubleValue)
                    maxVal = currentUnit.getUnitType.convertFrom(mHardUpperBound, mParameterBaseUnit, currentUnit, getDependingParam.getDoubleValue)
                    displayVal = currentUnit.getUnitType.convertFrom(value, mParameterBaseUnit, currentUnit, getDependingParam.getDoubleValue)
                End If

                If checkLimit = True Then
                    Throw New OutOfHardLimitsException(
                       String.Format(Messages.ERR_OUT_OF_HARD_LIMITS, ParamName, displayVal.ToString, minVal.ToString,
                                     currentUnit.ToString, maxVal.ToString, currentUnit.ToString))
                ElseIf Not supressLimitWarning Then
                    ' Suppressed checking still reports: the LIMIT_CHECK_SUPPRESSED warning is
                    ' traced unless supressLimitWarning is set, and the value is accepted.
                    Trace.WriteLine(String.Format(Messages.LIMIT_CHECK_SUPPRESSED, ParamName, displayVal.ToString, minVal.ToString,
                                     currentUnit.ToString, maxVal.ToString, currentUnit.ToString), TraceEventType.Warning.ToString)
                End If

            End If
            Return True

        End Function

        ''' <summary>
        ''' This function calculates the validity of the parameter value against the soft limits
        ''' It returns a warning message in case the value breaches a soft limit
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>The SoftLimit here is assigned via the limited parameters option in ranges.xml</remarks>
        Public Function getValidityAgainstSoftLimits(ByVal value As Double, ByVal currentUnit As Unit, Optional suppressWarning As Boolean = False) As String
            ' Builds the soft-limit warning for a base-unit value and records the outcome; an
            ' empty message means within limits. Besides the parameter's own soft range it checks
            ' the related parameters named in mSoftLimitCheckParams. Any exception in that work is
            ' swallowed, keeping whatever message was built up to that point.
            Dim warningMessage As String = ""

            Try

                ' Names are resolved to parameters of the owning model's case on every call.
                Dim param_list As List(Of Parameter) = Me.getSoftLimitCheckParams()

                'checking the soft limit of the paramter itself
                If value < getLowerBound() Or value > getUpperBound() Then

                    ' Same display rule as the hard check: plain conversion without a related
                    ' parameter or when the unit types agree, otherwise through the unit type with
                    ' the related parameter's value.
                    Dim minVal As Double
                    Dim maxVal As Double
                    Dim displayVal As Double

                    If getDependingParam() Is Nothing Or currentUnit.getUnitType.Equals(mParameterBaseUnit.getUnitType) Then
                        minVal = currentUnit.convertFrom(getLowerBound(), mParameterBaseUnit)
                        maxVal = currentUnit.convertFrom(getUpperBound(), mParameterBaseUnit)
                        displayVal = currentUnit.convertFrom(value, mParameterBaseUnit)
                    Else
                        ' convert by reverting degree of dissociation
                        minVal = currentUnit.getUnitType.convertFrom(getLowerBound(), mParameterBaseUnit, currentUnit, getDependingParam.getDoubleValue)
                        maxVal = currentUnit.getUnitType.convertFrom(getUpperBound(), mParameterBaseUnit, currentUnit, getDependingParam.getDoubleValue)
                        displayVal = currentUnit.getUnitType.convertFrom(value, mParameterBaseUnit, currentUnit, getDependingParam.getDoubleValue)
                    End If

                    warningMessage = String.Format(Messages.WARNING_OUT_OF_SOFT_LIMITS, ParamName,
                                                   displayVal.ToString, minVal.ToString,
                                                   currentUnit.ToString, maxVal.ToString, currentUnit.ToString)
                End If

                ' With exactly one related parameter, that parameter's own soft limits are checked
                ' first, using its value and its first display unit; only if it is out of range is
                ' a second line added, naming it and giving its bounds. Example: own value inside,
                ' related parameter outside, and the message is just that related line.
                If (param_list.Count() = 1) Then

                    'First the soft limit of the parameters, whose value will be used for the soft limit check, will be checked before checking the actual related parameter.
                    If (param_list(0).getValidityAgainstSoftLimits(param_list(0).getDoubleValue, param_list(0).getParameterUnits()(0)).Length > 0) Then
                        ' The related parameter's bounds are shown in its current display unit,
                        ' while this parameter's value is shown in currentUnit.
                        Dim minVal As Double = param_list(0).getCurrentUnit.convertFrom(param_list(0).getLowerBound, param_list(0).getParameterBaseUnit)
                        Dim maxVal As Double = param_list(0).getCurrentUnit.convertFrom(param_list(0).getUpperBound, param_list(0).getParameterBaseUnit)
                        Dim actual_value = currentUnit.convertFrom(value, Me.mParameterBaseUnit)

                        If warningMessage.Length > 0 Then
                            'if the warning message is already not empty then adding a new line, before proceeding.
                            warningMessage = warningMessage & vbCrLf
                        End If
                        warningMessage = warningMessage & String.Format(Messages.WARNING_OUT_OF_SOFT_LIMITS_RELATED_PARAMS, ParamName,
                                                                        actual_value.ToString, param_list(0).ParamName, minVal.ToString,
                                                                        param_list(0).getCurrentUnit.ToString, maxVal.ToString,
                                                                        param_list(0).getCurrentUnit.ToString)

                    End If

                ElseIf param_list.Count > 1 Then
                    ' With several related parameters each non-null, visible input is checked; the
                    ' returned text is not added to this message, so the effect is that each one's
                    ' own OutofSoftLimit flag and listener marks are refreshed.
                    For Each p In param_list
                        If p Is Nothing Then
                            Continue For
                        End If
                        If p.IsOutput Or Not p.IsVisible Then
                            Continue For
                        End If

                        Dim temp_message As String = p.getValidityAgainstSoftLimits(p.getDoubleValue, p.getParameterUnits()(0))

                    Next
                End If
            Catch ex As Exception

            End Try

            ' The flag mirrors the message: any text, own or related, sets OutofSoftLimit.
            If warningMessage.Length > 0 Then
                OutofSoftLimit = True
            Else
                OutofSoftLimit = False
            End If

            ' Only inputs pass the message to their non-parameter listeners; an empty message is
            ' passed on as well.
            If Not Me.IsOutput Then
                markOutOfSoftLimits(warningMessage)
            End If
            Return warningMessage 'or "" in case there is no breach of soft-limit
        End Function

        ''' <summary>
        ''' Reverse of convertToPramaValue: the stored base-unit value is converted into
        ''' currentUnit. MolPerLiter may be on either side, and in both cases the Shared molecular
        ''' weight is set from this parameter's name first.
        ''' </summary>
        Public Overrides Function getModelValue(ByRef currentUnit As Unit, Optional isIntervalValue As Boolean = False) As Double

            Dim retValue As Double = 0.0
            If Me.getDependingParam Is Nothing Then
                If TypeOf currentUnit Is MolPerLiter Then
                    MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight(Me.ParamName)
                    retValue = currentUnit.convertFrom(mParamValue, mParameterBaseUnit, isIntervalValue)
                ElseIf TypeOf mParameterBaseUnit Is MolPerLiter Then
                    MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight(Me.ParamName)
                    retValue = DirectCast(mParameterBaseUnit, MolPerLiter).convertTo(mParamValue, currentUnit, isIntervalValue)

                Else
                    retValue = currentUnit.convertFrom(mParamValue, mParameterBaseUnit, isIntervalValue)
                End If
            Else
                retValue = currentUnit.convertFrom(mParamValue, mParameterBaseUnit, getDependingParam.getDoubleValue, isIntervalValue)
            End If

            Return retValue

        End Function

        ''' <summary>
        ''' return the value and units of this parameter for viewing
        ''' with proper significant digits. 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Function getViewValue(ByVal u As Unit, Optional isIntervalValue As Boolean = False,
                                               Optional displayFormat As String = Nothing) As String

            ' Shows the stored value converted from the base unit.
            Return getViewValue(mParamValue, u, mParameterBaseUnit, isIntervalValue, displayFormat)

        End Function

        ''' <summary>
        ''' return the value of this parameter for viewing
        ''' with proper significant digits. 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Function getViewValue(ByVal value As Double, ByVal u As Unit, Optional isIntervalValue As Boolean = False, Optional displayFormat As String = Nothing) As String

            ' Shows any base-unit value, such as a limit, with this parameter's unit rules and
            ' digits.
            Return getViewValue(value, u, mParameterBaseUnit, isIntervalValue, displayFormat)

        End Function

        ''' <summary>
        ''' Converts value from oldUnit to currentUnit with the same MolPerLiter and
        ''' related-parameter rules as getModelValue, then formats it: a given displayFormat is used
        ''' as a plain Double format string, otherwise mSigDigits goes through
        ''' getProperDisplayOfDouble.
        ''' </summary>
        Public Overloads Function getViewValue(ByVal value As Double, ByVal currentUnit As Unit, ByVal oldUnit As Unit, ByVal isIntervalValue As Boolean, ByVal displayFormat As String) As String
            Dim retValue As Double = 0.0
            If Me.getDependingParam Is Nothing Then
                If TypeOf currentUnit Is MolPerLiter Then
                    MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight(Me.ParamName)
                    retValue = currentUnit.convertFrom(value, oldUnit, isIntervalValue)
                ElseIf TypeOf oldUnit Is MolPerLiter Then
                    MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight(Me.ParamName)
                    retValue = DirectCast(oldUnit, MolPerLiter).convertTo(value, currentUnit, isIntervalValue)
                Else
                    retValue = currentUnit.convertFrom(value, oldUnit, isIntervalValue)
                End If

            Else
                retValue = currentUnit.convertFrom(value, oldUnit, getDependingParam.getDoubleValue, isIntervalValue)
            End If

            If displayFormat Is Nothing Then
                ' mSigDigits is text and is converted to Integer at this call, so a non-numeric
                ' significantDigits setting fails here.
                Return getProperDisplayOfDouble(retValue, mSigDigits)
            Else
                Return retValue.ToString(displayFormat)
            End If

        End Function

        ''' <summary>
        ''' Formats d with sigDigit digits after the point, choosing between whole-number, fixed and
        ''' exponent forms by magnitude and by how many decimals d carries. NaN, zero and the
        ''' infinities return plain ToString; the other forms use Translator.CurrentCulture.
        ''' </summary>
        Public Shared Function getProperDisplayOfDouble(d As Double, sigDigit As Integer) As String
            If (Double.IsNaN(d) Or d = 0 Or d = Double.PositiveInfinity Or d = Double.NegativeInfinity) Then
                Return d.ToString
            End If

            Dim i As Integer
            ' Digit count above which whole numbers switch to exponent form: 99999 prints as
            ' 99999, while 123456 with sigDigit 4 prints as 1.2346e0005.
            Dim maxIntLength = 5  'max integer length of value before using E notation
            Dim displayString = "0."
            Dim eString = "e-"
            Dim displayFormat = ""
            ' For sigDigit 4 the loop yields "0.0000" and "e-0000"; with "e-" a sign appears only
            ' for negative exponents, and at least four exponent digits are written.
            For i = 1 To sigDigit
                displayString &= "0"
                eString &= "0"
                displayFormat &= "#"
            Next
            displayFormat &= ".##"

            ' Digits before the point for values of magnitude at least 1: 123.4 gives
            ' floor(2.09)+1 = 3. Smaller values give zero or less, e.g. 0.05 gives -1.
            Dim magnitude = CInt((System.Math.Floor(System.Math.Log10(Math.Abs(d))) + 1))
            ' d is converted to Decimal; element 3 of GetBits holds the flags, and on a
            ' little-endian machine byte 2 of those is the scale, the number of digits after the
            ' point: 3.14159 gives 5, 2.5 gives 1.
            Dim numDecimal = BitConverter.GetBytes(Decimal.GetBits(d)(3))(2)

            Dim retVal As String
            ' Values equal to their floor within a relative 1e-10 print without decimals, e.g. 42
            ' as 42, unless they have more than five digits.
            If compareFloats(d, Math.Floor(d)) Then
                If magnitude > maxIntLength Then
                    retVal = d.ToString(displayString & eString, Translator.CurrentCulture)
                Else
                    retVal = d.ToString("0", Translator.CurrentCulture)
                End If
            ElseIf numDecimal > sigDigit Then
                ' More decimals than sigDigit: positive values above 0.1 with at most five integer
                ' digits are rounded to sigDigit places, e.g. 3.14159 as 3.1416. Smaller or
                ' negative values switch to exponent form, e.g. 0.012345 as 1.2345e-0002.
                If magnitude <= maxIntLength And d > 0.1 Then
                    retVal = d.ToString(displayString, Translator.CurrentCulture)
                Else
                    retVal = d.ToString(displayString & eString, Translator.CurrentCulture)
                End If
            Else
                If magnitude > maxIntLength Then
                    retVal = d.ToString(displayString + eString, Translator.CurrentCulture)
                Else
                    ' Few enough decimals: fixed notation padded to sigDigit places, e.g. 2.5 with
                    ' 4 digits becomes 2.5000 and 0.05 becomes 0.0500. A value with more than five
                    ' integer digits, such as 123456.5, uses exponent form instead.
                    retVal = d.ToString("F" & sigDigit, Translator.CurrentCulture)
                End If
            End If

            Return retVal

        End Function

        ''' <summary>
        ''' Relative comparison: the difference is divided by the magnitude of a, or of b when a is
        ''' zero, and must stay below tol, 1e-10. Example: 5.00000000001 against 5 differs by 1e-11,
        ''' relative 2e-12, so the two count as equal.
        ''' </summary>
        Private Shared Function compareFloats(ByVal a As Double, ByVal b As Double, Optional ByVal tol As Double = 10 ^ -10) As Boolean
            If (a = b) Then
                Return True
            End If

            If (a <> 0) Then
                If Math.Abs(a - b) / Math.Abs(a) < tol Then
                    Return True
                End If
            ElseIf (b <> 0) Then
                If Math.Abs(a - b) / Math.Abs(b) < tol Then
                    Return True
                End If
            Else
                If Math.Abs(a - b) < tol Then
                    Return True
                End If
            End If
            Return False
        End Function

        Dim mParameterDisplayName As String
        ''' <summary>
        ''' Stored value in the base unit; conversions to and from display units happen in the
        ''' methods around it.
        ''' </summary>
        Dim mParamValue As Double
        Dim mOldValue As Double

        ' Unit information
        Dim mParameterBaseUnit As Unit

        Public Function getParameterBaseUnit() As Unit
            Return mParameterBaseUnit
        End Function

        ' units available in the parameter editor
        Dim mParameterUnits As Unit()

        ''' <summary>
        ''' Returns the array itself, not a copy; the soft-limit check uses its first entry as the
        ''' display unit of related parameters.
        ''' </summary>
        Public Function getParameterUnits() As Unit()
            Return mParameterUnits
        End Function

        Public Function getBaseUnitName() As String
            Return mParameterBaseUnit.getName
        End Function

        Public Function getCurrentUnitName() As String
            Return getCurrentUnit.getName
        End Function

        ''' <summary>
        ''' Display unit at mCurrentUnitIndex; the units array must be set and the index in range,
        ''' or the array access throws.
        ''' </summary>
        Public Function getCurrentUnit() As Unit
            Return mParameterUnits(mCurrentUnitIndex)
        End Function

        ''' <summary>
        ''' Late-bound lookup of the unit-system property named by mUnitSystemName, or Nothing when
        ''' no name is set; the result follows whichever unit system is selected when called.
        ''' </summary>
        Public Function getUnitSystemUnit() As Unit
            Return If(HasUnitSystemName,
                CallByName(UnitSystem.SelectedUnitSystem, mUnitSystemName, CallType.Get), Nothing)
        End Function


        ''' <summary>
        ''' Names in the same order as the units array, so an index into the result matches
        ''' mCurrentUnitIndex; Nothing for a missing or empty array.
        ''' </summary>
        Public Function getUnitsName() As String()
            If mParameterUnits IsNot Nothing AndAlso mParameterUnits.Count > 0 Then
                Dim names(mParameterUnits.Count - 1) As String
                For i = 0 To mParameterUnits.Count - 1
                    names(i) = mParameterUnits(i).getName
                Next
                Return names
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' set units available for parameter in parameter editor
        ''' </summary>
        ''' <param name="parameterUnits"></param>
        ''' <remarks></remarks>
        Public Sub setParameterUnits(ByVal parameterUnits As Unit())
            ' The array is kept by reference, and mCurrentUnitIndex is not adjusted, so it must
            ' still fit the new array.
            mParameterUnits = parameterUnits
        End Sub

        Public Sub setBaseUnit(ByVal paramUnit As Unit)
            mParameterBaseUnit = paramUnit
        End Sub

        ''' <summary>
        ''' Parameter method to respond to change in UnitSystemCollection
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub onUnitSystemChange() Implements IUnitSystemListener.onUnitSystemChange
            ' Parameters without a unit-system name keep their display unit when the unit system
            ' changes.
            If Not HasUnitSystemName Then
                Return
            End If


            Try
                Dim parameterUnitSystem As Unit = getUnitSystemUnit()
                ' A unit-system unit missing from the display units, or a Nothing unit, ends in
                ' the Catch below as a traced error, and the index stays as it was.
                If Not mParameterUnits.Contains(parameterUnitSystem) Then
                    Throw New Exception("Parameter does not have unit" & parameterUnitSystem.getName)
                End If
                Dim index As Integer = Array.IndexOf(mParameterUnits, parameterUnitSystem)
                ' No notification when the index does not change, so listeners react only to a
                ' real switch.
                If mCurrentUnitIndex = index Then Return
                mCurrentUnitIndex = index
                notifyListenersUnitChanged()
            Catch ex As Exception
                Trace.WriteLine(String.Format("Could not update parameter units: {0} {1}", ex.Message, ex.StackTrace), TraceEventType.Error.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Unit changes reach only value-change listeners that also implement
        ''' ParameterUnitChangedListener; the others are skipped.
        ''' </summary>
        Private Sub notifyListenersUnitChanged()
            If mValueChangeListeners IsNot Nothing Then

                For Each listener As IListener In mValueChangeListeners
                    Dim pUnitlistener As ParameterUnitChangedListener
                    pUnitlistener = TryCast(listener, ParameterUnitChangedListener)
                    If pUnitlistener IsNot Nothing Then
                        pUnitlistener.onParamUnitChanged()
                    End If
                Next
            End If
        End Sub

        ' maximum value for this parameter, default= double.MaxValue
        Dim mUpperBound As Double = Double.MaxValue
        ' minimum value for this parameter, default= double.MinValue
        Dim mLowerBound As Double = Double.MinValue
        ' hard maximum value for this parameter, default= double.MaxValue
        Dim mHardUpperBound As Double = Double.MaxValue
        ' hard minimum value for this parameter, default= double.MinValue
        Dim mHardLowerBound As Double = Double.MinValue

        ''' <summary>
        ''' Significant digits kept as text, as read from settings, and converted to Integer where
        ''' formatting happens. Default 4.
        ''' </summary>
        Dim mSigDigits As String = "4"
        ''' <summary>
        ''' Index into mParameterUnits of the display unit; saved as unitIndex, and replaced by the
        ''' unit-system unit when one is configured.
        ''' </summary>
        Dim mCurrentUnitIndex As Integer = 0

        ''' <summary>
        ''' Soft limits are in the base unit; breaching them only produces a warning.
        ''' </summary>
        Public Function getLowerBound() As Double
            Return mLowerBound
        End Function

        Public Sub setLowerBound(ByVal lowerBound As Double)
            mLowerBound = lowerBound
        End Sub

        Public Function getUpperBound() As Double
            Return mUpperBound
        End Function

        ''' <summary>
        ''' set upper bounds for this parameter
        ''' </summary>
        ''' <param name="upperBound">Max value of this parameter</param>
        ''' <remarks></remarks>
        Public Sub setUpperBound(ByVal upperBound As Double)
            mUpperBound = upperBound
        End Sub

        ''' <summary>
        ''' Both bounds are in the base unit, and their order is not checked: with a lower bound
        ''' above the upper, every value counts as a breach.
        ''' </summary>
        Public Sub setSoftLimits(ByVal lowerBound As Double, ByVal upperBound As Double)
            mLowerBound = lowerBound
            mUpperBound = upperBound
        End Sub

        ''' <summary>
        ''' Hard bounds, also in the base unit; setValue refuses values outside them unless hard
        ''' checking is off.
        ''' </summary>
        Public Sub setHardLimits(ByVal lowerBound As Double, ByVal upperBound As Double)
            mHardLowerBound = lowerBound
            mHardUpperBound = upperBound
        End Sub

        Public Function getHardUpperBound() As Double
            Return mHardUpperBound
        End Function

        Public Function getHardLowerBound() As Double
            Return mHardLowerBound
        End Function

        ''' <summary>
        ''' set constraint using double.MaxValue and double.MinValue
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub setNoLimits()
            ' Back to the defaults: both ranges span Double.MinValue to Double.MaxValue.
            mLowerBound = Double.MinValue
            mUpperBound = Double.MaxValue
            mHardLowerBound = Double.MinValue
            mHardUpperBound = Double.MaxValue
        End Sub

        ''' <summary>
        ''' Copies configuration and value into p. The units array and the related-parameter name
        ''' list are shared by reference with this parameter, so editing the list through one
        ''' changes both. p gets the related name but is not registered as that parameter's
        ''' listener.
        ''' </summary>
        Public Sub cloneProperties(ByVal p As Parameter)
            p.setParameterUnits(mParameterUnits)
            p.mUpperBound = Me.mUpperBound
            p.mLowerBound = Me.mLowerBound
            p.mHardUpperBound = Me.mHardUpperBound
            p.mHardLowerBound = Me.mHardLowerBound
            p.mParamValue = Me.mParamValue
            p.mCurrentUnitIndex = Me.mCurrentUnitIndex
            p.setDependingParamName(getDependingParamName())
            p.mSoftLimitCheckParams = Me.mSoftLimitCheckParams

            p.mSigDigits = Me.mSigDigits
            p.mDisplayOrder = Me.mDisplayOrder
            p.mParamInputNode = mParamInputNode
            p.SaveResult = Me.SaveResult
            p.mToolTips = Me.mToolTips
            ' Assigning through the private setter validates the name and registers p with
            ' UnitSystem; it comes last so the unit-system unit replaces the copied index.
            If Me.HasUnitSystemName Then
                p.UnitSystemName = Me.mUnitSystemName
            End If
        End Sub

        ''' <summary>
        ''' Creates a parameter owned by user, which the constructor already adds to that model.
        ''' Flags are copied directly, the rest through cloneProperties, and mCloneSample keeps a
        ''' reference to this source.
        ''' </summary>
        Public Overrides Function Clone(ByVal user As AbstractModel) As AbstractParameter

            Dim p As New Parameter(user, mParamName, mParameterBaseUnit)
            p.mDisplayName = mDisplayName
            p.mVisible = mVisible
            p.FlotoolsReport = FlotoolsReport
            p.mIsOutput = mIsOutput
            p.mHasResult = mHasResult
            p.mEnabled = mEnabled
            p.mIsParametric = mIsParametric
            p.sFlag = sFlag
            p.mHasUseInput = mHasUseInput
            p.mCloneSample = Me
            p.mShowInTable = mShowInTable
            cloneProperties(p)
            Return p

        End Function


#Region "Xml file Methods"
        ''' <summary>
        ''' use to store additional atrributes in xml database file.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub createParameterAttributes()
            ' currentValue uses Double.ToString with the thread's current culture; displayUnit is
            ' written only when display units exist, while unitIndex is always written.
            MyBase.createParameterAttributes()
            Me.paramAttributes.Add(New XAttribute("currentValue", mParamValue.ToString))

            If Me.mParameterUnits IsNot Nothing Then
                ' The unit's text is stored here, while readParamInputAttributes restores the unit
                ' from unitIndex instead.
                Me.paramAttributes.Add(New XAttribute("displayUnit", mParameterUnits(mCurrentUnitIndex).ToString))
            End If

            Me.paramAttributes.Add(New XAttribute("unitIndex", mCurrentUnitIndex.ToString))
        End Sub

        ''' <summary>
        ''' read attributes from modeling case file
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub readParamInputAttributes()
            ' Restores a saved case from mParamInputNode. unitIndex and currentValue must both be
            ' present, since their Value is read without a test; the value is parsed with the
            ' case's culture.
            MyBase.readParamInputAttributes()

            Dim unitIndex_string As String
            unitIndex_string = mParamInputNode.Attribute("unitIndex").Value
            mCurrentUnitIndex = Integer.Parse(unitIndex_string)
            mParamValue = Double.Parse(mParamInputNode.Attribute("currentValue").Value, DataController.getCorrosionCase.getCultureInfo())

            ' unitType names a Shared field on the type found through UnitType.getAssemblyName;
            ' that field's UnitType supplies the base unit. A name with no such field leaves
            ' classTypeField as Nothing, and the GetValue call then throws.
            If mParamInputNode.Attribute("unitType") IsNot Nothing Then
                Dim classTypeField As FieldInfo = Type.GetType(UnitType.getAssemblyName()).GetField(mParamInputNode.Attribute("unitType").Value)
                mParameterBaseUnit = CType(classTypeField.GetValue(Nothing), UnitType).getBaseUnit()
            End If


            If mParamInputNode.Attribute("units") IsNot Nothing Then
                ' units names a Shared Unit() field, read by reflection the same way; the array
                ' object is shared, not copied.
                Dim classTypeField As FieldInfo = Type.GetType(Unit.getAssemblyName()).GetField(mParamInputNode.Attribute("units").Value)
                mParameterUnits = DirectCast(classTypeField.GetValue(Nothing), Unit())
            End If
            If mParamInputNode.Attribute("hasResult") IsNot Nothing Then
                Me.HasResult = Boolean.Parse(mParamInputNode.Attribute("hasResult").Value)
            End If
            ' Once units are known, the restored value is checked again: the hard check uses its
            ' default and throws on a breach, and the soft result sets OutofSoftLimit, with the
            ' first display unit used only for messages.
            If Me.mParameterUnits IsNot Nothing Then
                Me.getValidityAgainstHardLimits(mParamValue, Me.mParameterUnits(0))
                If (getValidityAgainstSoftLimits(mParamValue, Me.mParameterUnits(0), False).Length > 0) Then
                    OutofSoftLimit = True
                Else
                    OutofSoftLimit = False
                End If

            End If
        End Sub

        ''' <summary>
        ''' Setup used when no attributes exist: no limits, the NULLTYPE base unit and the ph_units
        ''' list at index 0.
        ''' </summary>
        Public Overrides Sub populateAttributeManual()
            MyBase.populateAttributeManual()
            setNoLimits()
            mParameterBaseUnit = UnitType.NULLTYPE.getBaseUnit
            mParameterUnits = Unit.ph_units
            mCurrentUnitIndex = 0
        End Sub

#End Region

#Region "ParameterSensitivityListener method"

        ''' <summary>
        ''' Runs when the related parameter changes. For a dependent input, the stored value is
        ''' first converted to MOL_PERCENTAGE using the related parameter's old value, then
        ''' converted back using its new value, so the percentage stays the same while the stored
        ''' value moves. The sender must be a Parameter for OldValue to be read.
        ''' </summary>
        Public Sub onParamValueChanged(ByRef sender As AbstractParameter) Implements ParameterValueChangeListener.onParamValueChanged

            ' Always True, so only the related-parameter and output tests decide.
            Dim updateValue As Boolean = True

            If Not Me.getDependingParam Is Nothing Then
                If updateValue And Not IsOutput Then
                    Dim oldDependentParamValue As Double = DirectCast(sender, Parameter).OldValue
                    Dim convertedToOldUnit As Double = UnitType.PERCENT.convertFrom(Me.mParamValue, mParameterBaseUnit, Unit.MOL_PERCENTAGE, oldDependentParamValue)

                    'As object values are modified by -> setParamValue -> setValue -> notify listeners, the listener requesting more notify will cause deadlock.
                    Dim newValue As Double = UnitType.PERCENT.convertTo(convertedToOldUnit, Unit.MOL_PERCENTAGE, Unit.BAR, sender.getDoubleValue)
                    ' setValue runs with its defaults: the model recalculates, hard limits are
                    ' checked, and a breach throws to whoever called onParamValueChanged.
                    Me.setValue(newValue)
                End If
            End If

        End Sub

#End Region

        ''' <summary>
        ''' Passes a soft-limit message on to listeners that implement ParameterValueChangeListener
        ''' but are not Parameters, so dependent parameters registered as listeners are not marked
        ''' this way.
        ''' </summary>
        Public Sub markOutOfSoftLimits(resultOfCheck As String) Implements ParameterValueChangeListener.markOutOfSoftLimits

            ' No listener list means nothing to mark.
            If Me.mValueChangeListeners Is Nothing Then Return

            For Each listener As IListener In Me.mValueChangeListeners
                If TypeOf listener Is ParameterValueChangeListener And TryCast(listener, Parameter) Is Nothing Then

                    CType(listener, ParameterValueChangeListener).markOutOfSoftLimits(resultOfCheck)

                End If
            Next

        End Sub

        ''' <summary>
        ''' Tool-tip text; the XML reader turns NameList.XML_NEW_LINE_CHAR into CRLF, while settings
        ''' rows are taken as they are.
        ''' </summary>
        Dim mToolTips As String = ""

        ''' <summary>
        ''' read additional information
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub readParamAttributes(ByVal isOverwriting As Boolean)
            ' Applies a parameter definition from mXMLNode. Order matters: base unit and units
            ' first, then the stored unitIndex (only when overwriting), then the configuration and
            ' finally the unitSystem attribute, each later step able to replace the display index.
            ' defaultValue applies only when overwriting, and currentValue, read after it, wins
            ' whenever present.
            MyBase.readParamAttributes(isOverwriting)

            If mXMLNode.Attribute("unitType") IsNot Nothing Then
                Dim classTypeField As FieldInfo = Type.GetType(UnitType.getAssemblyName()).GetField(mXMLNode.Attribute("unitType").Value)
                mParameterBaseUnit = CType(classTypeField.GetValue(Nothing), UnitType).getBaseUnit()
            End If

            If mXMLNode.Attribute("units") IsNot Nothing Then
                Dim classTypeField As FieldInfo = Type.GetType(Unit.getAssemblyName()).GetField(mXMLNode.Attribute("units").Value)
                mParameterUnits = DirectCast(classTypeField.GetValue(Nothing), Unit())
            End If
            If isOverwriting And mXMLNode.Attribute("unitIndex") IsNot Nothing Then
                mCurrentUnitIndex = Integer.Parse(mXMLNode.Attribute("unitIndex").Value)
            End If

            'if the unitsystem is in the configuration file(it contains the name of the unit), use it to override the unitIndex 
            DataController.applyConfiguration(CType(Me, AbstractParameter))

            If mXMLNode.Attribute("unitSystem") IsNot Nothing Then
                ' The private setter validates and registers the name; the index then moves only
                ' when the unit-system unit is one of the display units.
                Me.UnitSystemName = mXMLNode.Attribute("unitSystem").Value
                If Me.mParameterUnits.Contains(Me.getUnitSystemUnit) Then
                    mCurrentUnitIndex = Array.IndexOf(mParameterUnits, getUnitSystemUnit())
                End If
            End If

            If isOverwriting And mXMLNode.Attribute("defaultValue") IsNot Nothing Then
                mParamValue = Double.Parse(mXMLNode.Attribute("defaultValue").Value, DataController.DEFAULT_CULTURE.NumberFormat)
            End If
            ' Parsed after defaultValue, so with both present the current value wins; both use
            ' DEFAULT_CULTURE.
            If mXMLNode.Attribute("currentValue") IsNot Nothing Then
                mParamValue = Double.Parse(mXMLNode.Attribute("currentValue").Value, DataController.DEFAULT_CULTURE.NumberFormat)
            End If

            If mXMLNode.Attribute("isParametric") IsNot Nothing Then
                Me.IsParametric = Boolean.Parse(mXMLNode.Attribute("isParametric").Value)
            End If
            ' hardLimit holds two numbers in the base unit separated by single spaces, lower
            ' first; any other part count is ignored, so "0  80" with two spaces has three parts
            ' and changes nothing. "max" in any case as the upper part means Double.MaxValue.
            ' Example: "0 max" gives 0 to Double.MaxValue, "1.5 80" gives 1.5 to 80.
            If mXMLNode.Attribute("hardLimit") IsNot Nothing Then
                Dim range() = mXMLNode.Attribute("hardLimit").Value.Split(" ")
                If range.Length = 2 Then
                    mHardLowerBound = Double.Parse(range(0), DataController.DEFAULT_CULTURE.NumberFormat)

                    ' To handle parameter values where there is no practically reported upper limit,
                    ' using "max" as the input value for those parameters in Ranges.xml file
                    If (String.Compare(range(1), "max", True) = 0) Then
                        mHardUpperBound = Double.MaxValue
                    Else
                        mHardUpperBound = Double.Parse(range(1), DataController.DEFAULT_CULTURE.NumberFormat)
                    End If
                End If
            End If
            ' softLimit uses the same "lower upper" form with "max" for no upper bound; both parts
            ' must be present, since the second is read directly.
            If mXMLNode.Attribute("softLimit") IsNot Nothing Then
                Dim range() = mXMLNode.Attribute("softLimit").Value.Split(" ")
                mLowerBound = Double.Parse(range(0), DataController.DEFAULT_CULTURE.NumberFormat)

                ' To handle parameter values where there is no practically reported upper limit,
                ' using "max" as the input value for those parameters in Ranges.xml file
                If (String.Compare(range(1), "max", True) = 0) Then
                    mUpperBound = Double.MaxValue
                Else
                    mUpperBound = Double.Parse(range(1), DataController.DEFAULT_CULTURE.NumberFormat)
                End If

            End If

            ' Kept as text; converted to a number when getViewValue formats.
            If mXMLNode.Attribute("significantDigits") IsNot Nothing Then
                mSigDigits = mXMLNode.Attribute("significantDigits").Value
            End If
            If mXMLNode.Attribute("toolTips") IsNot Nothing Then
                mToolTips = mXMLNode.Attribute("toolTips").Value.Replace(NameList.XML_NEW_LINE_CHAR, vbCrLf)
            End If
            ' Comma-separated parameter names, each trimmed: "A, B" becomes A and B. They are
            ' resolved to parameters only when soft limits are checked.
            If mXMLNode.Attribute("softLimitCheckParams") IsNot Nothing Then
                Dim params = mXMLNode.Attribute("softLimitCheckParams").Value.Split(",")
                For i As Integer = 0 To params.Length - 1
                    params(i) = params(i).Trim
                Next
                mSoftLimitCheckParams = params.ToList
            End If

        End Sub
        ''' <summary>
        ''' read information from config/Settings.xls
        ''' </summary>
        ''' <param name="row"></param>
        ''' <remarks></remarks>
        Public Overrides Sub readDefaultValue_Settings(ByVal row As DataRow)
            ' Settings-row form of readParamAttributes: each column is applied only when the table
            ' has it and the cell is not DBNull. Unlike the XML reader, unitIndex, defaultValue
            ' and currentValue apply without the overwrite condition, there is no unit-system
            ' step, and tool tips are taken as they are.
            MyBase.readDefaultValue_Settings(row)
            Dim culture As CultureInfo

            If row.Table.Columns.Contains("unitType") AndAlso row("unitType") IsNot DBNull.Value Then
                ' The cell value is used as the field name through implicit conversion, with the
                ' same reflection lookup as in the XML reader.
                Dim classTypeField As FieldInfo = Type.GetType(UnitType.getAssemblyName()).GetField(row("unitType"))
                mParameterBaseUnit = CType(classTypeField.GetValue(Nothing), UnitType).getBaseUnit()
            End If

            If row.Table.Columns.Contains("units") AndAlso row("units") IsNot DBNull.Value Then
                Dim classTypeField As FieldInfo = Type.GetType(Unit.getAssemblyName()).GetField(row("units"))
                mParameterUnits = DirectCast(classTypeField.GetValue(Nothing), Unit())
            End If

            If row.Table.Columns.Contains("unitIndex") AndAlso row("unitIndex") IsNot DBNull.Value Then
                mCurrentUnitIndex = Integer.Parse(row("unitIndex"))
            End If

            If row.Table.Columns.Contains("defaultValue") AndAlso row("defaultValue") IsNot DBNull.Value Then
                culture = DataController.DEFAULT_CULTURE
                mParamValue = Double.Parse(row("defaultValue"), culture.NumberFormat)
            End If

            ' Read after defaultValue, so it wins when both cells are filled.
            If row.Table.Columns.Contains("currentValue") AndAlso row("currentValue") IsNot DBNull.Value Then
                culture = DataController.DEFAULT_CULTURE
                mParamValue = Double.Parse(row("currentValue"), culture.NumberFormat)
            End If
            If row.Table.Columns.Contains("isParametric") AndAlso row("isParametric") IsNot DBNull.Value Then
                Me.IsParametric = Boolean.Parse(row("isParametric"))
            End If
            ' Same "lower upper" format as the XML hardLimit, including the two-part rule and
            ' "max".
            If row.Table.Columns.Contains("hardLimit") AndAlso row("hardLimit") IsNot DBNull.Value Then
                Dim range As String() = row("hardLimit").Split(" ")
                If range.Length = 2 Then
                    mHardLowerBound = Double.Parse(range(0), DataController.DEFAULT_CULTURE.NumberFormat)

                    ' To handle parameter values where there is no practically reported upper limit,
                    ' using "max" as the input value for those parameters in Ranges.xml file
                    If (String.Compare(range(1), "max", True) = 0) Then
                        mHardUpperBound = Double.MaxValue
                    Else
                        mHardUpperBound = Double.Parse(range(1), DataController.DEFAULT_CULTURE.NumberFormat)
                    End If
                End If
            End If
            If row.Table.Columns.Contains("softLimit") AndAlso row("softLimit") IsNot DBNull.Value Then
                Dim range As String() = row("softLimit").Split(" ")

                mLowerBound = Double.Parse(range(0), DataController.DEFAULT_CULTURE.NumberFormat)

                ' To handle parameter values where there is no practically reported upper limit,
                ' using "max" as the input value for those parameters in Ranges.xml file
                If (String.Compare(range(1), "max", True) = 0) Then
                    mUpperBound = Double.MaxValue
                Else
                    mUpperBound = Double.Parse(range(1), DataController.DEFAULT_CULTURE.NumberFormat)
                End If
            End If

            If row.Table.Columns.Contains("significantDigits") AndAlso row("significantDigits") IsNot DBNull.Value Then
                mSigDigits = row("significantDigits")
            End If
            If row.Table.Columns.Contains("toolTips") AndAlso row("toolTips") IsNot DBNull.Value Then
                mToolTips = row("toolTips")
            End If

        End Sub

        ''' <summary>
        ''' Writes the base-unit value and display index back into the first row of the settings
        ''' table "Parameter" whose name equals this parameter's name; columns the table lacks are
        ''' skipped.
        ''' </summary>
        Public Overrides Sub writeValue_Setting()

            Dim param_row = From p In DataController.settingsManager.Data.Tables("Parameter")
                            Where p.Field(Of String)("name") = mParamName
            ' A LINQ query object is never Nothing; the row test below is what handles a parameter
            ' missing from the table.
            If param_row IsNot Nothing Then
                Dim row = param_row.FirstOrDefault()
                If row IsNot Nothing Then
                    If row.Table.Columns.Contains("currentValue") Then
                        row("currentValue") = mParamValue
                    End If
                    If row.Table.Columns.Contains("unitIndex") Then
                        row("unitIndex") = mCurrentUnitIndex
                    End If

                End If
            End If

        End Sub


#Region "ADS condition parameters as Soft Limit"
        Dim mSoftLimitCheckParams As New List(Of String) 'list of related parameter to be used in the soft-limit check

#End Region

        ''' <summary>
        ''' Returns the live list, so names added through it change what getSoftLimitCheckParams
        ''' resolves.
        ''' </summary>
        Public ReadOnly Property SoftLimitCheckParams As List(Of String)
            Get
                Return mSoftLimitCheckParams
            End Get
        End Property

        ''' <summary>
        ''' Resolves the configured names to parameters of the owning model's case, in the listed
        ''' order, skipping Nothing and empty names; with no names configured the result is an empty
        ''' list, never Nothing.
        ''' </summary>
        Public Function getSoftLimitCheckParams() As List(Of Parameter)
            'Soft-Limit check will be done against the AutoManu parameter of the ADS as this is the one that determines the other parameters.

            If mSoftLimitCheckParams.Count = 0 Then
                Return New List(Of Parameter)
            End If

            ' Assigning to the function name sets the value VB returns at End Function.
            getSoftLimitCheckParams = New List(Of Parameter)
            For Each v As String In mSoftLimitCheckParams
                If Not v Is Nothing And Not v.Equals("") Then
                    Dim p As Parameter = mUser.getCorrosionCase.getParameter(v)
                    getSoftLimitCheckParams.Add(p)
                    'display unit index will be used from the related parameter.
                End If
            Next

        End Function
        ''' <summary>
        ''' Name of the related parameter; empty means independent. It is resolved to a parameter on
        ''' each use.
        ''' </summary>
        Dim mDependingParamName As String = ""

        ''' <summary>
        ''' Instance switch read by both setValue overloads: False lets out-of-range values through
        ''' with a traced warning instead of OutOfHardLimitsException.
        ''' </summary>
        Public Property CheckHardLimit As Boolean
            Get
                Return checkLimit
            End Get
            Set(value As Boolean)
                checkLimit = value
            End Set
        End Property

        ''' <summary>
        ''' Result of the latest soft-limit check, also set while reading a case; writeInExcel
        ''' reports it.
        ''' </summary>
        Protected isOutofSoftLimit As Boolean = False

        Public Property OutofSoftLimit As Boolean
            Get
                Return isOutofSoftLimit
            End Get
            Set(value As Boolean)
                isOutofSoftLimit = value
            End Set
        End Property

        ''' <summary>
        ''' Looks the related parameter up by name in the owning model's case on every call, so it
        ''' needs mUser; an empty name gives Nothing.
        ''' </summary>
        Public Function getDependingParam() As Parameter

            If mDependingParamName IsNot Nothing And Not mDependingParamName.Equals("") Then
                Dim p As Parameter = mUser.getCorrosionCase.getParameter(mDependingParamName)
                Return p
            Else
                Return Nothing
            End If

        End Function

        ' Name of parameter whose value determines the value of this parameter.
        Public Sub setDependingParam(name As String)

            setDependingParamName(name)
            ' Registering makes onParamValueChanged run on changes of that parameter; the name
            ' must resolve to an existing parameter.
            getDependingParam.registerListener(Me)

        End Sub

        Public Sub setDependingParamName(name As String)
            mDependingParamName = name
        End Sub
        Public Function getDependingParamName() As String
            Return mDependingParamName
        End Function

#Region "Write casefile methods"
        ''' <summary>
        ''' Adds the value as one line after the base class's lines, formatted with the current
        ''' culture.
        ''' </summary>
        Public Overrides Sub writeTxtCaseFile(ByVal fileWrite As Global.System.IO.StreamWriter)
            MyBase.writeTxtCaseFile(fileWrite)

            fileWrite.WriteLine(mParamValue.ToString)
        End Sub
        ''' <summary>
        ''' Uses the model-wide caseFileNumberFormat provider.
        ''' </summary>
        Public Overrides Function toCaseFileString() As String
            Return mParamValue.ToString(AbstractModel.caseFileNumberFormat)
        End Function
#End Region

        ''' <summary>
        ''' Returns the value formatted with the thread's current culture.
        ''' </summary>
        Public Overrides Function getStringValue() As String
            Dim culInfo As System.Globalization.CultureInfo = DataController.getCultureInfo()

            Return mParamValue.ToString
        End Function
        Public Function getXmlStringValue() As String
            'the number is coverted with the ";" separator.
            Dim culInfo As System.Globalization.CultureInfo = Me.mUser.getCorrosionCase.getCultureInfo()
            ' Formats with the owning case's number format, so the decimal separator follows the
            ' case.
            Return mParamValue.ToString(culInfo.NumberFormat)
        End Function

        ''' <summary>
        ''' Boxes the base-unit Double.
        ''' </summary>
        Public Overrides Function getValue() As Object
            Return getDoubleValue()
        End Function

        ''' <summary>
        ''' Example: display name Temperature with base unit text degC gives "Temperature / (degC)";
        ''' without a unit only the display name.
        ''' </summary>
        Public Overrides Function toCommentsString() As String
            If hasUnit Then
                Return DisplayName & " / (" + mParameterBaseUnit.ToString & ")"
            Else
                Return DisplayName
            End If

        End Function
        Public Overrides Function toCommentsString(ByVal text As String, ByVal location As AbstractParameter.TextLocation) As String
            If (text Is Nothing) Then Return toCommentsString()
            ' Places text around the display name: with name T and text max, Prefix gives "max T /
            ' (unit)", Infix "T max unit" and Suffix "T / (unit) max". Without a unit Infix joins
            ' with no space, and an unknown location gives a single space.
            Select Case location
                Case TextLocation.Prefix 'Prefix
                    If hasUnit Then
                        Return text & " " & DisplayName & " / (" + mParameterBaseUnit.ToString & ")"
                    Else
                        Return text & " " & DisplayName
                    End If
                Case TextLocation.Infix 'Infix
                    If hasUnit Then
                        Return DisplayName & " " & text & " " & mParameterBaseUnit.ToString
                    Else
                        Return DisplayName & text
                    End If

                Case TextLocation.Suffix 'Suffix
                    If hasUnit Then
                        Return DisplayName & " / (" + mParameterBaseUnit.ToString & ") " & text
                    Else
                        Return DisplayName & " " & text
                    End If
                Case Else
                    Return " "
            End Select


        End Function

        ''' <summary>
        ''' Without a unit all three affixes are dropped and only the display name is returned.
        ''' </summary>
        Public Overrides Function toCommentsString(ByVal prefix As String, ByVal infix As String, ByVal suffix As String) As String
            If hasUnit Then
                Return prefix & DisplayName & infix & mParameterBaseUnit.ToString & suffix
            Else
                Return DisplayName
            End If
        End Function

        ''' <summary>
        ''' Uses the internal name rather than the display name, and the given unit rather than the
        ''' base unit.
        ''' </summary>
        Public Overrides Function toCommentsString(ByRef u As Unit) As String
            Return ParamName & " / (" & u.ToString & ")"
        End Function

        ''' <summary>
        ''' Fills four cells on one row starting at column: name, value formatted in the current
        ''' display unit, that unit's name and, when the last soft check found a breach, a note.
        ''' </summary>
        Public Overrides Sub writeInExcel(sheet As Excel.Worksheet, row As Integer, column As Integer)
            sheet.Cells(row, column) = mParamName
            sheet.Cells(row, column + 1) = getViewValue(Me.getCurrentUnit)
            sheet.Cells(row, column + 2) = getCurrentUnitName()
            sheet.Cells(row, column + 3) = If(OutofSoftLimit, "Input Parameter out of program soft-limit", "")
        End Sub

    End Class

End Namespace
