' Runs a batch of point-model corrosion simulations, one for each combination of values of the
' model's varying range parameters, and writes one delimited line per combination to the output
' writer. prepareSimulation or autoCalculate builds mAllCombins from the values matrix and caches
' its count; simulate then loops while combinIndex is below that count, applying each combination
' to a cloned case, running the point model and appending the results. The output option list is
' assembled from chemistry, flow and condensation output parameters plus two fixed entries, and
' the header and data writers both walk its items in list order. RandomModel shares the same base;
' its prepareSimulation returns False and several of its overrides throw.
Imports System.Console
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.util.units
Imports System.IO

Namespace multiplex

    <Serializable>
    Public Class ParametricModel
        Inherits MultiPlexModel

        Private batch As Integer = 10

        ''' <summary>
        ''' Combinations in run order; combinIndex indexes into it, and saveCurrentSimuResult reads
        ''' the entry at combinIndex.
        ''' </summary>
        Protected mAllCombins As List(Of ACombination)
        ''' <summary>
        ''' Zero-based position of the combination being run; prepareSimulation resets it,
        ''' autoCalculate does not.
        ''' </summary>
        Protected combinIndex As Integer = 0
        Protected record As String = ""
        ''' <summary>
        ''' Cached count of mAllCombins; hasNextSimulation compares against it, so it must be
        ''' refreshed whenever the list is regenerated.
        ''' </summary>
        Protected totalCombins As Integer = 0
        ''' <summary>
        ''' True after a combination was actually simulated, False when corrosion was not possible
        ''' for it.
        ''' </summary>
        Protected simulationPerformed As Boolean = False

        Public Sub New()
            MyBase.New()

            ' Both constructors set the same names after base construction, so the model reports
            ' itself as parametric whichever one is used.
            mModelName = NameList.MODEL_NAME_PARAMETRIC_MODEL
            mDisplayName = NameList.DISPLAY_NAME_PARAMETRIC_MODEL
        End Sub

        Public Sub New(ByRef cc As AbstractCase)
            MyBase.New(cc)

            mModelName = NameList.MODEL_NAME_PARAMETRIC_MODEL
            mDisplayName = NameList.DISPLAY_NAME_PARAMETRIC_MODEL
        End Sub

        ''' <summary>
        ''' Returns early when the model has no output options parameter; otherwise the groups are
        ''' merged in a fixed order, which fixes the column order of header and data lines.
        ''' </summary>
        Public Overrides Sub makeOutputOptionList()
            Dim outOption As ListParameter = getOutputOptions()
            If outOption Is Nothing Then
                Exit Sub
            End If

            ' adding chemistry related outputs
            addChemistryOutputOptions(True)
            addFlowOutputOptions(True)
            addCondensationOutputOptions(True)
            addPointOutputOptions(True)
        End Sub

        ''' <summary>
        ''' Every chemistry parameter that is enabled, visible and an output is merged by name: an
        ''' existing entry only has its enabled flag changed and a new one is added with False as
        ''' its last argument, so repeated calls do not duplicate entries.
        ''' </summary>
        Private Sub addChemistryOutputOptions(ByVal isEnabled As Boolean)
            Dim outOption As ListParameter = Me.getParameter(NameList.OUTPUT_OPTIONS)

            Dim paramList As ArrayList = getCorrosionCase().getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getAllParameters()
            For Each outParam As AbstractParameter In paramList
                If outParam.IsEnabled And outParam.IsVisible And outParam.IsOutput Then
                    If outOption.Contains(outParam.ParamName) Then
                        outOption.Enabled(outParam.ParamName, isEnabled)
                    Else
                        outOption.Add(outParam.ParamName, isEnabled, False)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same merge as the chemistry variant; unlike the condensation variant there is no guard,
        ''' so the case must contain a flow model.
        ''' </summary>
        Private Sub addFlowOutputOptions(ByVal isEnabled As Boolean)
            Dim outOption As ListParameter = Me.getParameter(NameList.OUTPUT_OPTIONS)

            Dim paramList As ArrayList = getCorrosionCase().getModel(NameList.MODEL_TYPE_FLOW_MODEL).getAllParameters()
            For Each outParam As AbstractParameter In paramList
                If outParam.IsEnabled And outParam.IsVisible And outParam.IsOutput Then
                    If outOption.Contains(outParam.ParamName) Then
                        outOption.Enabled(outParam.ParamName, isEnabled)
                    Else
                        outOption.Add(outParam.ParamName, isEnabled, False)
                    End If
                End If
            Next
        End Sub

        Private Sub addCondensationOutputOptions(ByVal isEnabled As Boolean)
            Dim outOption As ListParameter = Me.getParameter(NameList.OUTPUT_OPTIONS)
            ' The condensation model is optional; when the case has none, no condensation entries
            ' are added.
            If getCorrosionCase().getModel(NameList.MODEL_TYPE_CONDENSATION) Is Nothing Then
                Return
            End If
            Dim paramList As ArrayList = getCorrosionCase().getModel(NameList.MODEL_TYPE_CONDENSATION).getAllParameters()
            For Each outParam As AbstractParameter In paramList
                If outParam.IsEnabled And outParam.IsVisible And outParam.IsOutput Then
                    If outOption.Contains(outParam.ParamName) Then
                        outOption.Enabled(outParam.ParamName, isEnabled)
                    Else
                        outOption.Add(outParam.ParamName, isEnabled, False)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds or re-flags the two fixed entries, the corrosion rate and "Point Run"; the header
        ''' writer skips "Point Run" by its literal name.
        ''' </summary>
        Private Sub addPointOutputOptions(ByVal isEnabled As Boolean)
            Dim outOption As ListParameter = Me.getParameter(NameList.OUTPUT_OPTIONS)
            If outOption.Contains(NameList.CORROSION_RATE) Then
                outOption.Enabled(NameList.CORROSION_RATE, isEnabled)
            Else
                outOption.Add(NameList.CORROSION_RATE, isEnabled, False)
            End If

            If outOption.Contains("Point Run") Then
                outOption.Enabled("Point Run", isEnabled)
            Else
                outOption.Add("Point Run", isEnabled, False)
            End If
        End Sub

        'Various UI setups
        Public Overrides Function useOutputButton() As Boolean 'output button/action on toolbar and menu
            ' True shows the output action on the toolbar and menu for this model.
            Return True
        End Function


        Public Overrides Function useSelectParamButton() As Boolean
            Return True
        End Function

        Public Overrides Function getOutputOptions() As ListParameter
            Return getParameter(NameList.OUTPUT_OPTIONS)
        End Function

        Public Overrides Function getOutputOptionsAsString() As String
            ' Always the empty string for this model.
            Return ""
        End Function

        'selects output list for results
        Protected Overrides Sub selectReportParameters()
            ' Hides the elapsed time and current run counter from the report.
            Me.getParameter(NameList.SIMU_TIME).ShowInReport = False
            Me.getParameter(NameList.SIMU_COUNT_CURRENT).ShowInReport = False
        End Sub

        ''' <summary>
        ''' Rebuilds mDoubleParamGroupList from scratch on each call, then recomputes the validity
        ''' flags and group visibility.
        ''' </summary>
        Public Overrides Sub collectDoubleParameters()
            If (mDoubleParamGroupList Is Nothing) Then
                mDoubleParamGroupList = New List(Of ParamGroup)
            Else
                mDoubleParamGroupList.Clear()
            End If
            Dim paramList As ArrayList = getAllParameters()
            Dim paramG As ParamGroup() = Nothing

            If paramList IsNot Nothing Then

                ' param is typed Object, so .user and .IsVisible are resolved late at run time;
                ' each owning group is added once, and the range parameter is registered as
                ' varying only when both it and its base parameter are visible.
                For Each param As Object In paramList
                    If TypeOf (param) Is LinearRangeParameter Then
                        If Not mDoubleParamGroupList.Contains(param.user) Then
                            mDoubleParamGroupList.Add(param.user)
                        End If

                        If param.IsVisible Then
                            If CType(CType(param, VaryingParameter).BaseParam, AbstractParameter).IsVisible Then
                                addVaryingParameter(CType(param, VaryingParameter))
                            End If
                        End If
                    End If
                Next
            End If

            ' Second pass: each parameter in a collected group is first marked valid and then
            ' invalid when it has no base parameter or the base is hidden; the casts require these
            ' groups to hold only range parameters.
            For Each pGr As ParamGroup In mDoubleParamGroupList

                paramList = pGr.getAllParameters()


                For Each varPara As AbstractParameter In paramList
                    CType(varPara, VaryingParameter).Vaild = True
                    Dim ap As AbstractParameter = CType(varPara, LinearRangeParameter).BaseParam
                    If ap Is Nothing Then
                        CType(varPara, VaryingParameter).Vaild = False
                    Else
                        If (ap.IsVisible = False) Then
                            CType(varPara, VaryingParameter).Vaild = False
                        End If

                    End If
                Next

            Next

            ' A group of this model is visible exactly when at least one of its parameters is; the
            ' search stops at the first visible one.
            paramG = Me.getParamGroups()
            For Each pGr2 As ParamGroup In paramG

                pGr2.IsVisible = False

                For Each par As AbstractParameter In pGr2.getAllParameters
                    If (par.IsVisible = True) Then
                        pGr2.IsVisible = True
                        Exit For

                    End If
                Next par
            Next pGr2
            Trace.WriteLine("Double varying parameters were collected")
        End Sub

        'guides running
        Public Overrides Function prepareSimulation() As Boolean

            ' Regenerates the combinations and restarts at the first one, so a repeated run never
            ' continues from a stale index; returning False when there are no combinations keeps
            ' the run from starting.
            mAllCombins = genCombinations(genValuesMatrix())
            totalCombins = mAllCombins.Count
            combinIndex = 0
            Me.getParameter(NameList.SIMU_COUNT_TOTAL).setValue(totalCombins, True, True, False, False)
            If totalCombins > 0 Then
                Return True
            End If
            Return False
        End Function


        'writes header to output file
        Protected Overrides Sub createHeaderForOutputFile(ByVal fs As StreamWriter)
            ' The first two lines give a culture marker and the culture name, so that a reader of
            ' the file knows how the numbers that follow are formatted.
            Dim line As String = "#CultureInfo" & vbCrLf
            line &= DataController.getCultureInfo.Name & vbCrLf
            line &= "#Each line of data contains following data:" & vbCrLf
            Dim s As String = "#"
            For Each vp As VaryingParameter In mVaryingParams
                ' Each varying parameter becomes name{values} with values joined by "/" in format
                ' "0.##"; for example base name T with values 20 and 25.5 gives "T{20/25.5}" and
                ' 25.555 would print as 25.56.
                s &= vp.BaseParam.ParamName & "{" & String.Join("/", vp.getValues().Select(Function(d) d.ToString("0.##"))) & "}"
                s &= listSeparator
            Next

            line &= s

            For Each li As ListParameterItem In getOutputOptions.Items
                If li.Name = "Point Run" Then
                    Continue For
                End If
                ' Only options that are both enabled and selected become columns, the same filter
                ' the data writer applies.
                If li.Enabled = False Or li.Selected = False Then
                    Continue For
                End If

                line &= li.Name
                line &= listSeparator
            Next


            ' Drops the separator appended after the last column.
            fs.WriteLine(line.Remove(line.Length - listSeparator.Length))
        End Sub

        'Returns true if the model and all sub models has all the required parameter
        'and ready for simulation
        Public Overrides Function isReadyForSimulation(Optional showMessage As Boolean = True) As Boolean
            ' result tracks whether any varying parameter exists and allParamsValid whether none
            ' has a zero interval; both warnings can be printed and the method returns their
            ' conjunction.
            Dim result As Boolean = True
            Dim allParamsValid As Boolean = True
            If mVaryingParams IsNot Nothing Then
                If mVaryingParams.Count > 0 Then
                    ' Each varying parameter is cast to LinearRangeParameter, and the first one
                    ' with interval 0 ends the scan.
                    For Each lp As LinearRangeParameter In mVaryingParams
                        If lp.getInterval() = 0 Then
                            allParamsValid = False
                            Exit For
                        End If
                    Next
                Else
                    result = False
                End If
            Else
                result = False
            End If

            If result = False And showMessage = True Then
                Trace.WriteLine("There are no varying parameters to perform parametric run. Please select at least one" +
                                " varying parameter before starting simulation.", TraceEventType.Warning.ToString)
            End If

            If allParamsValid = False And showMessage = True Then
                Trace.WriteLine("Please set interval more than 0 for every varying parameter before starting simulation.", TraceEventType.Warning.ToString)
            End If
            Return result And allParamsValid
        End Function

        ''' <summary>
        ''' Same null and empty test as isReadyForSimulation, without the interval check or any
        ''' messages.
        ''' </summary>
        Protected Overridable Function checkIfHasVaryingParams() As Boolean
            If mVaryingParams Is Nothing Then
                Return False
            Else
                If mVaryingParams.Count = 0 Then
                    Return False
                End If
            End If
            Return True
        End Function

        'checks simulation state and tells if next simulation should occur
        Protected Overrides Function hasNextSimulation() As Boolean
            ' A stop request is seen only here, so the combination in progress still finishes and
            ' is saved before the loop ends.
            Return combinIndex < totalCombins And mSimuState <> SimuState.STATE_STOP
        End Function

        ''' <summary>
        ''' Refreshes the combination list and published total without resetting combinIndex, unlike
        ''' prepareSimulation.
        ''' </summary>
        Public Overrides Sub autoCalculate()
            mAllCombins = genCombinations(genValuesMatrix())
            totalCombins = mAllCombins.Count
            Me.getParameter(NameList.SIMU_COUNT_TOTAL).setValue(totalCombins, True, True, False, False)
        End Sub

        'simulates 
        Public Overrides Sub simulate()
            Trace.WriteLine(DisplayName & " is starting ...", TraceEventType.Information.ToString)
            MyBase.simulate()
            changeSimulationState(CorrosionModel.SIMULATION_STATE.Running)
            Try
                ' Each pass updates progress, schedules a point model, runs or skips it,
                ' optionally saves its case, writes a result line and only then advances
                ' combinIndex.
                While (hasNextSimulation())
                    ' Called before scheduling so the displayed counter already shows the
                    ' one-based number of the combination about to run.
                    updateCurrentValueFields()

                    'set of all point models handled by next line
                    mCurSinglePModel = scheduleNextSimulation()
                    ' Each combination gets its own output name, for example combinIndex 3 gives
                    ' "Point_Combination_3.output".
                    Dim i As String = "Point_Combination_" & combinIndex.ToString & ".output"
                    mCurSinglePModel.setOutputPath(i)

                    ' Stays NaN unless one of the branches below assigns it.
                    Dim corrRate As Double = Double.NaN
                    If mCurSinglePModel.isCorrosionPossible(True) Then
                        ' A data collection failure throws; the Catch below closes the writer and
                        ' ends the run, so the remaining combinations are not simulated.
                        If Not mCurSinglePModel.collectDataForCorrSim Then
                            Trace.WriteLine(String.Format(Messages.ERR_FAILED_TO_COLLECT_DATA) & "Simulation is aborted.", TraceEventType.Error.ToString)
                            Throw New MulticorpException(String.Format(Messages.ERR_FAILED_TO_COLLECT_DATA) & "Simulation is aborted.")
                        End If

                        mCurSinglePModel.simulateWithoutState()

                        ' The rate is read through the shared PointModel.getCorrsim() accessor,
                        ' not through mCurSinglePModel.
                        PointModel.getCorrsim().getCorrosionRate(corrRate)
                        simulationPerformed = True
                    Else
                        ' A combination where corrosion is not possible is recorded with a rate of
                        ' 0 after a 10 ms pause.
                        corrRate = 0.0
                        Threading.Thread.Sleep(10)
                        simulationPerformed = False
                    End If

                    'If option is set to save times' data. 
                    Dim sp As OptionParameter = DataController.getAllSettings.getParameter(NameList.SAVE_POINT)
                    If (sp IsNot Nothing) Then
                        ' An integer value of 0 enables saving each point case; any other value
                        ' only logs that saving is disabled.
                        If (sp.getIntegerValue = 0) Then

                            ' The file name joins the temp folder path, the index and a fixed
                            ' suffix, for example index 2 gives the folder path followed by
                            ' "2_$dup$_.mcinput".
                            Dim duppath As String = DataController.getCorrosionCase.fileManager.mtempFolderPath & combinIndex & "_$dup$_.mcinput"
                            Dim dupCase As AbstractCase = CType(mCurSinglePModel.getCorrosionCase.Clone, AbstractCase)
                            ' The clone's simulation type option is set to 1 before it is saved.
                            CType(dupCase.getParameter(NameList.SIMU_TYPE), OptionParameter).CurrentOption = 1
                            dupCase.save(True, False, False, duppath)
                        Else
                            Trace.WriteLine("Point model saving is disabled! Enable it through Settings -> Advanced -> Save Point Models", TraceEventType.Verbose.ToString)
                        End If
                    Else
                        Trace.WriteLine("Point model saving is not available! Please reset settings to defaults to enable advanced options.", TraceEventType.Verbose.ToString)
                    End If

                    ' Written before combinIndex is advanced because saveCurrentSimuResult reads
                    ' the combination at the current index.
                    saveCurrentSimuResult(outputWriter, corrRate)
                    combinIndex += 1

                End While

                outputWriter.Close()
                ' A normal end calls simulationfinished and resets the varying parameters' current
                ' positions; a stopped run only logs the stop.
                If Not (mSimuState = SimuState.STATE_STOP) Then
                    Me.simulationfinished()
                    Trace.WriteLine(DisplayName & " completed successfully.", TraceEventType.Information.ToString)
                    updateCurrentValueParameters()
                Else
                    Trace.WriteLine("Parametric Model simulation has stopped.", TraceEventType.Information.ToString)
                End If

                ' Clearing the clone makes the next run build a fresh copy of the case in
                ' scheduleNextCombination.
                cloneCase = Nothing
            Catch ex As Exception
                If Not (outputWriter Is Nothing) Then
                    outputWriter.Close()
                End If
                Trace.WriteLine("Error happened during simulation of " & mModelName & " " & ex.Message, TraceEventType.Error.ToString)
                If Not (mSimuState = SimuState.STATE_STOP) Then
                    Me.simulationfinished()
                Else
                    Trace.WriteLine("Parametric Model simulation has stopped.", TraceEventType.Information.ToString)
                End If
                cloneCase = Nothing
            End Try
        End Sub

        'sets up next model run 
        Protected Overrides Function scheduleNextSimulation() As PointModel
            ' Requires combinIndex below totalCombins, which hasNextSimulation ensures before each
            ' call.
            Return scheduleNextCombination(mAllCombins(combinIndex))
        End Function

        'checks corrosion possibility
        Public Overrides Function isCorrosionPossible(Optional ByVal showError As Boolean = True) As Boolean
            ' Each varying parameter is cast to LinearRangeParameter; the first invalid one ends
            ' the check, and its name appears in the error when showError is set.
            For Each lp As LinearRangeParameter In getVaryingParameters()
                If Not lp.isValidParam Then
                    If showError Then
                        Trace.WriteLine("Not all varying parameters have valid value. Simulation can not be started " & lp.ParamName & " is not valid. Please make sure every varying parameter has valid values", TraceEventType.Error.ToString)
                    End If
                    Return False
                End If
            Next
            Return True
        End Function

        'setups a new simulation run based on give combination 
        Protected Function scheduleNextCombination(ByVal aCombination As ACombination) As PointModel
            ' hasClone is True when cloneCase is Nothing, so the case is cloned and its corrosion
            ' model cleared only for the first combination of a run; later combinations reuse that
            ' clone.
            Dim hasClone As Boolean = (cloneCase Is Nothing)
            If hasClone Then
                cloneCase = CType(mCorrosionCase.Clone, AbstractCase)
                cloneCase.clearModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            End If

            ' A new point model is made for every combination, bound to the clone, and given this
            ' model's simulation duration.
            Dim pModel As PointModel = cloneCase.makeNewPointModel
            pModel.setCorrosionCase(cloneCase)
            pModel.getParameter(NameList.SIMU_DURATION).setValue(Me.getParameter(NameList.SIMU_DURATION).getDoubleValue(), True, True, False, False)

            ' The combination's values are applied to the clone and the returned case replaces
            ' cloneCase.
            cloneCase = aCombination.updatePointModel(cloneCase)

            ' Pre-calculation runs after the new values are in place so derived values reflect
            ' this combination.
            cloneCase.preCalculate()
            Return pModel
        End Function


        Protected Overrides Sub updateCurrentValueFields()
            ' The counter is one-based while the listener receives the completed count; for
            ' combinIndex 4 of 10 the counter reads 5 and the listener gets 4 and 10.
            Me.getParameter(NameList.SIMU_COUNT_CURRENT).setValue(combinIndex + 1, True, True, False, False)
            notifySimuProgressListenerToUpdate(Me.getParameter(NameList.SIMU_COUNT_CURRENT).getDoubleValue() - 1, Me.getParameter(NameList.SIMU_COUNT_TOTAL).getDoubleValue)
        End Sub

        ''' <summary>
        ''' Assigns combine(i) to the i-th varying parameter, so combine needs at least as many
        ''' entries as mVaryingParams.
        ''' </summary>
        Protected Sub updateCurrentValueParameters(ByVal combine() As Double)
            For i As Integer = 0 To mVaryingParams.Count - 1
                CType(mVaryingParams(i), AbstractParameter).setValue(CType(combine(i), Object), True, True, False, False)
            Next
        End Sub
        ''' <summary>
        ''' Resets the current position of every range parameter to 0; other kinds of varying
        ''' parameter are left alone.
        ''' </summary>
        Protected Sub updateCurrentValueParameters()
            For i As Integer = 0 To mVaryingParams.Count - 1
                If TypeOf (mVaryingParams(i)) Is LinearRangeParameter Then
                    CType(mVaryingParams(i), LinearRangeParameter).setCurrent(0)
                End If
            Next

        End Sub

        'saves corrosion info to related pid.
        Protected Overrides Sub saveCurrentSimuResult(ByVal fs As StreamWriter, ByVal rate As Double)
            ' The rate is rounded to two decimals only for this trace message; the file receives
            ' the unrounded value.
            Trace.WriteLine("Corrosion rate for parametric simulation " & (combinIndex + 1).ToString & " is " & Math.Round(rate, 2).ToString & " " & Unit.MM_PER_YEAR.ToString, TraceEventType.Information.ToString)
            saveCurrentSimuCombination(fs, combinIndex, mAllCombins(combinIndex), rate)
        End Sub

        ''' <summary>
        ''' Writes the combination values in format "0.##" first, then one column per enabled and
        ''' selected output option in list order.
        ''' </summary>
        Protected Sub saveCurrentSimuCombination(ByVal fs As StreamWriter, ByVal simuIndex As Integer, ByVal combination As ACombination, ByVal data As Double)
            Dim line As String = ""

            For Each d As Double In combination.getCombination
                line = line & d.ToString("0.##") & listSeparator
            Next

            For Each childLp As ListParameterItem In Me.getOutputOptions.Items

                Try
                    'If the child is not enabled, or shouldn't be in the output list, just skip ahead to the next item 
                    ' in the Output options listbox 
                    If Not (childLp.Enabled) Or Not (childLp.Selected) Then
                        Continue For
                    End If

                    ' The "Corrosion Rate" item is filled from the rate argument with the default
                    ' number format rather than from a case parameter.
                    If childLp.Name = "Corrosion Rate" Then
                        line = line & data.ToString
                        line = line & listSeparator
                        Continue For
                    End If

                    'otherwise, retrieve the correct value and type case it to a string from parameter
                    Dim cx As AbstractParameter
                    ' Other columns are read by name from the current point model's case, which
                    ' holds the values of this combination.
                    cx = mCurSinglePModel.getCorrosionCase.getParameter(childLp.Name)
                    'mCurSinglePModel contains the 'right' variables for 'this' computation
                    If Not cx Is Nothing Then
                        line = line & cx.getStringValue
                    Else
                        ' An option with no matching parameter is written as 0.
                        line = line & CDbl(0)
                    End If
                    line = line & listSeparator

                Catch ex As Exception
                    Trace.WriteLine("Error in printing the parameter " & childLp.Name, TraceEventType.Error.ToString)
                End Try

            Next

            ' Drops the separator appended after the last column.
            line = line.Remove(line.Length - listSeparator.Length)

            fs.WriteLine(line)
        End Sub

        ''' <summary>
        ''' Re-applies each varying parameter's base unit and unit list to its underlying parameter,
        ''' which must be a Parameter for the casts to succeed.
        ''' </summary>
        Protected Overrides Sub finishConstructCurrentValueFields()

            If mVaryingParams IsNot Nothing Then
                For Each lp As VaryingParameter In mVaryingParams
                    'set Parameter unit
                    CType(lp.getParameter, Parameter).setBaseUnit(CType(lp.getParameter, Parameter).getParameterBaseUnit)
                    CType(lp.getParameter, Parameter).setParameterUnits(CType(lp.getParameter, Parameter).getParameterUnits)
                Next
            End If

        End Sub

        Public Overrides Function getDescId() As String
            Return NameList.SIMULATION_PARAMETRIC_MODEL_DESC
        End Function

        ''' <summary>
        ''' Creates a fresh model bound to the parent, or to this model's own case when no parent is
        ''' given; combinations and the index are not carried over.
        ''' </summary>
        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            Dim pmodel As ParametricModel = New ParametricModel()
            If parent Is Nothing Then
                pmodel.setCorrosionCase(Me.getCorrosionCase())
            Else
                pmodel.setCorrosionCase(parent)
            End If

            Return pmodel
        End Function
    End Class

    ''' <summary>
    ''' Shares the multiplex base with ParametricModel; hasNextSimulation returns True,
    ''' prepareSimulation returns False, and scheduleNextSimulation, wasSimulationSuccess and
    ''' makeOutputOptionList throw.
    ''' </summary>
    Public Class RandomModel
        Inherits MultiPlexModel

        Public Sub New()
        End Sub

        Public Sub New(ByVal cc As AbstractCase)
            MyBase.New(cc)

        End Sub

        ''' <summary>
        ''' Logs a trace line and returns True on every call.
        ''' </summary>
        Protected Overrides Function hasNextSimulation() As Boolean
            Trace.WriteLine("TRACE: Need to implement hasNextSimulation in " & mModelName)
            Return True
        End Function

        Protected Overrides Sub saveCurrentSimuResult(fs As StreamWriter, rate As Double)
            Trace.WriteLine("TRACE: Need to implement saveCurrentSimuResult in " & mModelName)
        End Sub

        Protected Overrides Function scheduleNextSimulation() As PointModel
            Throw New Exception("Method getTemperatureParam() is not supported in this version of PittCorpModel.")
        End Function

        Public Overrides Function wasSimulationSuccess() As Boolean
            Throw New Exception("Method wasSimulationSuccess() is not supported in this version of RandomModel.")
        End Function

        ''' <summary>
        ''' False hides the output action on the toolbar and menu for this model.
        ''' </summary>
        Public Overrides Function useOutputButton() As Boolean 'output button/action on toolbar and menu
            Return False
        End Function


        Public Overrides Function useSelectParamButton() As Boolean
            Return True
        End Function

        Public Overrides Sub makeOutputOptionList()
            Trace.WriteLine("TRACE: Need to implement makeOutputOptionList in " & mModelName)
            Throw New NotImplementedException("makeOutputOptionList not implemented in RandomModel")
        End Sub

        ''' <summary>
        ''' Always binds the new instance to this model's own case, whatever parent is passed.
        ''' </summary>
        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            Dim pmodel As RandomModel = New RandomModel()
            pmodel.setCorrosionCase(Me.getCorrosionCase())

            Return pmodel
        End Function

        ''' <summary>
        ''' Returns False on every call.
        ''' </summary>
        Public Overrides Function prepareSimulation() As Boolean
            Return False
        End Function
    End Class

End Namespace
