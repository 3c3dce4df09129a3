Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.helper
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.corrcase
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports System.ComponentModel
Imports System.IO
Imports System.Threading

Namespace multiplex.simulationmode

    Partial Friend MustInherit Class AbstractSimulationMode
        Implements IExtendedDataTableParent, SimulationStateListener

        '---------------------------
        ' Properties and Data Fields
        '---------------------------
        Protected _parent As corrosion.WellcorpCorrosionModel
        Protected _pointsTable As ExtendedDataTable
        ''' <summary>
        ''' The setter notifies listeners. Writing _pointsTable directly, as preparePointsTable
        ''' does, skips that notification.
        ''' </summary>
        Friend Property PointsTable As ExtendedDataTable
            Get
                Return Me._pointsTable
            End Get
            Private Set(value As ExtendedDataTable)
                Me._pointsTable = value
                Me._parent.notifyListenersCorrPointsTableChanged()
            End Set
        End Property

        ''' <summary>
        ''' Each mode must set this in its constructor, or prepareSimulation throws.
        ''' </summary>
        Friend Property ResultsColumns() As String()

        Friend Property SimulationMode As basemodel.MultiPlexModel.SimulationMode

        ''' <summary>
        ''' When False, simulateRow never runs the corrosion model for this mode.
        ''' </summary>
        Friend Overridable Property DoCorrosion As Boolean = True
        ''' <summary>
        ''' When True, rows only run the chemistry and flow models to propagate pressure. No results
        ''' are recorded and the corrosion model is not run.
        ''' </summary>
        Friend Property IsWellPressureCalc As Boolean = False

        'Threading
        Protected _cts As CancellationTokenSource

        'corrosion case
        Protected _ccase As AbstractCase

        'row related data
        Protected _row As DataRow
        Protected _nextrow As DataRow

        'Overall simulation result data that includes results table and parameters table
        Protected _simResult As WellcorpSimulationResult
        Protected _pointModel As PointModel

        'Relevant labels
        Protected _datetimeStr As String

        'Result group
        Protected _resultsGroup As ResultTreeNodeGroup

        'temp io writer (e.g., chemistry model may write some messages to the file for logging
        Protected _outputWriter As StreamWriter

        '---------------------------
        ' Methods
        '---------------------------
        ''' <summary>
        ''' Get ready for the simulation (e.g., set required constants or values to null before running).
        ''' This method may be overridden and which will be called before running the actual simulation.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend MustOverride Sub preparePointsTable()

        Friend Sub New(parent As corrosion.WellcorpCorrosionModel)
            Me._parent = parent
        End Sub

        ''' <summary>
        ''' The points table is built only on the first call. Later calls reuse it and only clear
        ''' the results columns.
        ''' </summary>
        Friend Overridable Function prepareSimulation() As Boolean

            If Me.PointsTable Is Nothing Then
                Me.preparePointsTable()
            End If

            If Me.ResultsColumns Is Nothing Then
                'Actually, each simulation mode should provide a list of columns results to be populated.
                Throw New Exception("Results columns are not specified.")
            Else
                'Set the results columns to be nothing so that they can be populated when the simulation is running.
                For Each row As DataRow In Me._pointsTable.Rows
                    For Each resultcol As String In Me.ResultsColumns
                        row(resultcol) = DBNull.Value
                    Next
                Next
            End If

            Return True
        End Function

        Friend Overridable Function identifyPreliminaryModels() As String()
            Return New String() {}
        End Function

        Public Sub onExtendedDataTableChanged(tbl As ExtendedDataTable) Implements IExtendedDataTableParent.onExtendedDataTableChanged

        End Sub

        ''' <summary>
        ''' To simulate a row on the table (the calculation starts here)
        ''' </summary>
        ''' <param name="row">The current row data</param>
        ''' <param name="simResult">The simulation result that will be populated after simulatoin of the given row completed </param>
        ''' <param name="ccase">The corrosion case, from which the flow model, chemistry model, and corrosion parameters will be obtained and run</param>
        ''' <param name="cts">Wellcorp scheduler assigns a cancelation token to the model and checks whether the token is caceled at every step of calculation to see</param>
        ''' <param name="outputWriter">The temp streamwriter that is opened for any calculation process to write text to the file for logging</param>
        ''' <param name="nextRow">The next row data for calculations that requires both current and next data pieces</param>
        ''' <remarks></remarks>
        Friend Overridable Sub simulateRow(ByRef row As DataRow, ByRef simResult As WellcorpSimulationResult, _
                               ByRef ccase As AbstractCase, ByRef pModel As PointModel, _
                               ByRef cts As CancellationTokenSource, ByRef outputWriter As StreamWriter, _
                               Optional ByRef nextRow As DataRow = Nothing)

            'Initialization case, fluid model, and points table
            Me._cts = cts
            ' The arguments are kept in fields so that the overridable steps can reach the current
            ' row, case and next row without being passed them.
            Me._ccase = ccase
            Me._pointModel = pModel
            Me._simResult = simResult
            Me._row = row
            Me._nextrow = nextRow

            'Initialize datetime string
            Me._datetimeStr = Now.ToString("MMddyy_hhmmss")

            'Initialize output writer
            Me._outputWriter = outputWriter

            'Check if the doSimulation is specified to run
            If Not Me.doSimulation() Then Return

            'Set model parameters based on table's parameter mapping
            For Each col As DataColumn In Me.PointsTable.Columns
                ' Each mapped column pushes its row value into one or more model parameters.
                ' MappingModelType, MappingParamGroup and MappingParamName are read in parallel by
                ' index, so they must have equal length.
                Dim pcol = TryCast(col, AbstractParameterDataColumn)
                If pcol IsNot Nothing AndAlso pcol.MappingModelType IsNot Nothing Then
                    For ii = 0 To pcol.MappingModelType.Count - 1
                        'Get model
                        Dim tmodel As AbstractModel
                        ' A corrosion-case mapping targets the case itself rather than one of its
                        ' models.
                        If pcol.MappingModelType(ii) = NameList.MODEL_TYPE_CORROSION_CASE Then
                            tmodel = Me._ccase
                        Else
                            tmodel = Me._ccase.getModel(pcol.MappingModelType(ii))
                        End If

                        If pcol.MappingParamGroup(ii) IsNot Nothing Then
                            tmodel = tmodel.getParamGroup(pcol.MappingParamGroup(ii))
                        End If

                        'Set parameters
                        Dim tval As Object = Me._row(col)
                        ' An empty cell leaves the parameter unchanged, so it keeps whatever value
                        ' the previous row set.
                        If Not IsDBNull(tval) Then
                            tmodel.getParameter(pcol.MappingParamName(ii)).setValue(tval, False, True, False, False)
                        End If
                    Next
                End If
            Next

            'Add temperature and pressure values to the results tree root first
            If Not Me.IsWellPressureCalc Then
                ' Inputs are recorded before the models run, so they remain in the results even if
                ' the row is cancelled partway through.
                Me._simResult.ParamResultsGroup.getParamResultNodeByParamName(NameList.TEMPERATURE).addValue(Me._row(NameList.TEMPERATURE))
                Me._simResult.ParamResultsGroup.getParamResultNodeByParamName(NameList.TOTAL_PRESSURE).addValue(Me._row(NameList.TOTAL_PRESSURE))
                Me.addResultsToResultsGroup(Me._row, Me._simResult)
            End If

            '-----------------------
            'GENERAL SIMULATE BLOCK
            '-----------------------
            'Run chemistry and flow models
            runPreliminaryModels()

            'Start calculation of corrosion theory
            If Me._cts.Token.IsCancellationRequested Then Return

            ' Corrosion runs only in the main pass of modes with DoCorrosion set. Otherwise the
            ' thread pauses for 100 ms instead.
            If Not Me.IsWellPressureCalc And Me.DoCorrosion Then
                runCorrosionModel()
            Else
                Thread.Sleep(100)
            End If

            'Update next-row for line-oriented simulation mode
            If Me._nextrow IsNot Nothing Then
                ' updateNextPoint runs only when a next row was supplied, so the last point of a
                ' line never writes forward.
                updateNextPoint()
            End If
        End Sub

        Protected Overridable Sub runPreliminaryModels()
        End Sub

        Protected Overridable Function doSimulation() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' autoCalculate runs before doCalculation. Results go to the group named after the model's
        ''' DisplayName, and models that do not implement IResultsModel add nothing.
        ''' </summary>
        Protected Overridable Sub runChemistryModel()
            Dim chemModel = DirectCast(Me._ccase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL), ChemistryModel)
            chemModel.autoCalculate()
            chemModel.doCalculation()

            'add result values to the results group
            If Not IsWellPressureCalc Then
                If Not Me.IsWellPressureCalc Then
                    Dim rchemModel = TryCast(chemModel, IResultsModel)
                    If rchemModel IsNot Nothing Then
                        rchemModel.addResultToParamResultNode(Me._simResult.ParamResultsGroup.getResultTreeNodeGroupByName(chemModel.DisplayName))
                    End If
                End If
            End If
        End Sub

        Protected Overridable Sub runFlowModel()
            Dim flwModel = DirectCast(Me._ccase.getModel(NameList.MODEL_TYPE_FLOW_MODEL), FlowModel)
            flwModel.autoCalculate()
            flwModel.doCalculation()

            'record the single wall shear stress value for faster calculations
            Dim singleWallShearStress = flwModel.getParameter(NameList.WSS_IN_LIQUID_LAYER).getDoubleValue

            'add result values to the results group
            If Not IsWellPressureCalc Then
                Dim rflowModel = TryCast(flwModel, IResultsModel)
                If rflowModel IsNot Nothing Then
                    rflowModel.addResultToParamResultNode(Me._simResult.ParamResultsGroup.getResultTreeNodeGroupByName(flwModel.DisplayName))
                End If
            End If
        End Sub

        Protected Overridable Sub handleSimulationModelSelection()

        End Sub

        ''' <summary>
        ''' The base returns Nothing, and modes that do not override this keep it so.
        ''' </summary>
        Friend Overridable Function getResultsGroup() As ResultTreeNodeGroup
            Return Nothing
        End Function

        ''' <summary>
        ''' This method only works for line models that have multiple points (e.g., pipe, transmission line and flowline).
        ''' </summary>
        ''' <remarks></remarks>
        Friend Overridable Sub addResultsToResultsGroup(row As DataRow, simResult As WellcorpSimulationResult)
        End Sub

        ''' <summary>
        ''' This method only works for line models that have multiple points (e.g., pipe, transmission line and flowline).
        ''' </summary>
        ''' <remarks></remarks>
        Friend Overridable Sub updateNextPoint()
        End Sub

        Public Sub onSimulationStateChange() Implements SimulationStateListener.onSimulationStateChange

        End Sub

    End Class
End Namespace
