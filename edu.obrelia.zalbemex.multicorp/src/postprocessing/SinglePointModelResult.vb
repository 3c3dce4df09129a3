' Reads a point-model text output file into an ordered list of per-loop records, then turns those
' records into plot series or worksheet rows. loadData scans the file for three section markers:
' species names, layer positions and loop blocks. Each loop block is parsed by the field count of
' its header row, followed by porosity and pH rows and, when present, concentration and flux rows
' per species. The loop list, species names, layer array and NFL are shared by every getter.
' getDataset sends history requests to getters that give one point per loop against time in days,
' and profile requests to getters that give one loop's values across layers against distance in
' micrometers. A load must run first, or the getters return Nothing or fail.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.util.plot
Imports System.IO
Imports edu.obrelia.zalbemex.multicorp.basemodel.PointModel
Imports System.Globalization

Namespace postprocessing

    ''' <summary>
    ''' This class design to save and parse the output data of PointModel
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public Class SinglePointModelResult
        Inherits CorrosionResult

#Region "Declare variables"

        ''' <summary>
        ''' Set to the number of layer positions parsed from the row after the "#Layers" marker.
        ''' </summary>
        Private NY As Integer = 0
        ''' <summary>
        ''' Number of pH values in the first kept loop, set at the end of a load; profile getters
        ''' iterate over this many layers, so with 20 pH values a pH profile has 20 points.
        ''' </summary>
        Private NFL As Integer = 0
        Private data() As LoopResult
        ''' <summary>
        ''' Trimmed names read from the row after "#Species Names"; their order is the row order of
        ''' each loop's concentration and flux arrays, and lookups use Array.IndexOf, which needs an
        ''' exact, case-sensitive match.
        ''' </summary>
        Protected speciesNames() As String
        ''' <summary>
        ''' Layer positions, treated as meters by converttoPostProcessingUnit and shown in
        ''' micrometers on profile x axes.
        ''' </summary>
        Private mLayer() As Double

        ''' <summary>
        ''' Loop records in file order, leaving out loops at or before SimCutOffTime; every series
        ''' getter indexes into this list.
        ''' </summary>
        Protected dataOfLoops As List(Of LoopResult)
#End Region

        Private currAnalysisType As ANALYSIS_TYPE
        Private scaleFactorForFlux As Integer = 1000000 'note that ph should be scaled differently to also show the change between values around 7 
        Private scaleFactorForPorosity As Integer = 10000
#Region "constructors and initializers"

        ''' <summary>
        ''' Both constructors create the list, so hasData, getNumOfLoops and the count-checked
        ''' getters can run before any load.
        ''' </summary>
        Public Sub New()
            mCorrosionResultName = NameList.MODEL_NAME_SINGLE_POINT_MODEL_RESULT
            dataOfLoops = New List(Of LoopResult)
        End Sub

        Public Sub New(ByVal cc As AggregateModel)
            MyBase.New(cc)
            mCorrosionResultName = NameList.MODEL_NAME_SINGLE_POINT_MODEL_RESULT
            dataOfLoops = New List(Of LoopResult)
        End Sub

#End Region

#Region "update data"
        ''' <summary>
        ''' Counts loops, while getLoadState reads mHasData. After a load that keeps no loops the
        ''' two can disagree.
        ''' </summary>
        Public Overrides Function hasData() As Boolean
            If dataOfLoops.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Clears the loops and the flag together so hasData and getLoadState agree; species names,
        ''' layers and NFL keep their old values until the next load replaces them.
        ''' </summary>
        Public Sub unloadData()
            dataOfLoops.Clear()
            Me.mHasData = False
        End Sub

        ''' <summary>
        ''' Loads from the stored OutputPath without notifying listeners or calling identifyState,
        ''' unlike the overload that takes a path; a Nothing or empty path does nothing.
        ''' </summary>
        Public Overloads Sub doLoadData()
            If _outputPath Is Nothing Then Exit Sub
            If _outputPath.Length > 0 Then
                loadData(_outputPath)
            End If
        End Sub

        ''' <summary>
        ''' Listeners are notified and the state is recomputed after loadData returns, even when the
        ''' load failed and left the list empty.
        ''' </summary>
        Public Overrides Sub doLoadData(ByVal newPath As String)
            loadData(newPath)
            notifyDataListener()
            identifyState()
        End Sub

        Private Sub loadData(ByVal newPath As String)
            ' A fixed en-US culture sets the decimal format and the list separator used to split
            ' rows, so parsing does not depend on the machine's regional settings.
            Dim cultureInfo As New System.Globalization.CultureInfo("en-US")
            ' Species count used to size the concentration and flux arrays; it stays 0 when no
            ' species header comes before a loop, and then empty arrays are stored and no extra
            ' rows are read for that loop.
            Dim NS As Integer
            Try
                ' Only the loop list is cleared here, not mHasData. After a failed load, the list
                ' and mHasData are cleared and the shared display flags keep their earlier values.
                dataOfLoops.Clear()

                ' The reader is held in a field and closed on both the success path and the
                ' failure path below.
                outputFileReader = New StreamReader(newPath)

                Dim line As String
                ' Lines that do not start with a known marker are skipped, which is also how rows
                ' of a skipped loop are passed over; species and layer sections must come before
                ' the loop blocks that depend on NS.
                Do While (outputFileReader.Peek() >= 0)
                    line = outputFileReader.ReadLine()
                    If (line.StartsWith("#Species Names")) Then   'format of singlepointmodel
                        ' The species list is the whole next line, split on the culture's list
                        ' separator.
                        speciesNames = (outputFileReader.ReadLine().Split(cultureInfo.TextInfo.ListSeparator))

                        For i = 0 To speciesNames.Count - 1
                            speciesNames(i) = speciesNames(i).Trim()
                        Next
                        NS = speciesNames.Length

                    ElseIf (line.StartsWith("#Layers")) Then
                        mLayer = parseDoublesFromString(outputFileReader.ReadLine, cultureInfo)
                        NY = mLayer.Length
                    ElseIf (line.StartsWith("#Loop")) Then
                        ' Each "#Loop" marker is followed by a header row; the number of fields in
                        ' that row picks the layout of the block.
                        Dim result As New LoopResult
                        Dim doubleContent() As String = outputFileReader.ReadLine().Split(cultureInfo.TextInfo.ListSeparator)

                        ' Five fields give time, corrosion rate, scaling tendency, supersaturation
                        ' and time step; six add a precipitation rate before the time step; eight
                        ' split supersaturation and precipitation into FeCO3 and FeS pairs. Any
                        ' other count reads no porosity or pH rows, yet the record is still added
                        ' below.
                        If doubleContent.Count = 5 Then

                            result.Simulation_Time = Double.Parse(doubleContent(0), cultureInfo.NumberFormat)

                            ' Continue Do leaves before the porosity and pH rows are read, so
                            ' those rows and any concentration rows go through the outer loop and
                            ' are ignored. With a cut-off of 10, loops at times 10 and below are
                            ' dropped and a loop at 10.5 is kept.
                            If result.Simulation_Time <= SimCutOffTime Then
                                Continue Do
                            End If

                            result.Corrosion_Rate = Double.Parse(doubleContent(1), cultureInfo.NumberFormat)
                            result.Scaling_Tendency = Double.Parse(doubleContent(2), cultureInfo.NumberFormat)
                            result.Super_Saturation = Double.Parse(doubleContent(3), cultureInfo.NumberFormat)
                            result.Time_Step = Double.Parse(doubleContent(4), cultureInfo.NumberFormat)
                            result.Porosity = parseDoublesFromString(outputFileReader.ReadLine(), cultureInfo)
                            result.PHValue = parseDoublesFromString(outputFileReader.ReadLine(), cultureInfo)

                        ElseIf doubleContent.Count = 6 Then
                            result.Simulation_Time = Double.Parse(doubleContent(0), cultureInfo.NumberFormat)

                            If result.Simulation_Time <= SimCutOffTime Then
                                Continue Do
                            End If

                            result.Corrosion_Rate = Double.Parse(doubleContent(1), cultureInfo.NumberFormat)
                            result.Scaling_Tendency = Double.Parse(doubleContent(2), cultureInfo.NumberFormat)
                            result.Super_Saturation = Double.Parse(doubleContent(3), cultureInfo.NumberFormat)
                            result.Precipitation_Rate = Double.Parse(doubleContent(4), cultureInfo.NumberFormat)
                            result.Time_Step = Double.Parse(doubleContent(5), cultureInfo.NumberFormat)
                            result.Porosity = parseDoublesFromString(outputFileReader.ReadLine(), cultureInfo)
                            result.PHValue = parseDoublesFromString(outputFileReader.ReadLine(), cultureInfo)
                        ElseIf doubleContent.Count = 8 Then
                            result.Simulation_Time = Double.Parse(doubleContent(0), cultureInfo.NumberFormat)

                            If result.Simulation_Time <= SimCutOffTime Then
                                Continue Do
                            End If

                            result.Corrosion_Rate = Double.Parse(doubleContent(1), cultureInfo.NumberFormat)
                            result.Scaling_Tendency = Double.Parse(doubleContent(2), cultureInfo.NumberFormat)
                            result.Super_Saturation_FeCO3 = Double.Parse(doubleContent(3), cultureInfo.NumberFormat)
                            result.Super_Saturation_FeS = Double.Parse(doubleContent(4), cultureInfo.NumberFormat)
                            result.Precipitation_Rate_FeCO3 = Double.Parse(doubleContent(5), cultureInfo.NumberFormat)
                            result.Precipitation_Rate_FeS = Double.Parse(doubleContent(6), cultureInfo.NumberFormat)
                            result.Time_Step = Double.Parse(doubleContent(7), cultureInfo.NumberFormat)
                            result.Porosity = parseDoublesFromString(outputFileReader.ReadLine(), cultureInfo)
                            result.PHValue = parseDoublesFromString(outputFileReader.ReadLine(), cultureInfo)

                            ' In the eight-field layout the pH row can hold more values than the
                            ' porosity row, so pH is cut to the porosity length to keep the two
                            ' aligned by layer; with 20 porosity and 21 pH values, the first 20 pH
                            ' values are kept.
                            If result.PHValue.Length > result.Porosity.Length Then
                                Dim tmpArr(result.Porosity.Length - 1) As Double
                                For i = 0 To result.Porosity.Length - 1
                                    tmpArr(i) = result.PHValue(i)
                                Next
                                result.PHValue = tmpArr
                            End If
                        End If

                        'Add data for concentration and flux if needed
                        If outputFileReader.Peek() >= 0 AndAlso Not Char.IsWhiteSpace(Chr(outputFileReader.Peek())) Then
                            ' Extra rows are read only when the next character exists and is not
                            ' whitespace, so a blank line after the pH row ends the block;
                            ' otherwise 2 × NS rows follow, alternating concentration and flux for
                            ' each species in speciesNames order.
                            Dim listOfConcentration(NS - 1)() As Double
                            Dim listOfFlux(NS - 1)() As Double

                            For j As Integer = 0 To NS - 1
                                listOfConcentration(j) = parseDoublesFromString(outputFileReader.ReadLine(), cultureInfo)
                                listOfFlux(j) = parseDoublesFromString(outputFileReader.ReadLine(), cultureInfo)
                            Next

                            result.Species_Concentration = listOfConcentration
                            result.Species_Flux = listOfFlux
                        End If

                        ' The record is added whatever header layout it had, so later loops may
                        ' carry Nothing for fields their layout did not fill.
                        dataOfLoops.Add(result)

                    End If
                Loop

                ' NFL comes from the first kept loop only, and later loops are not checked against
                ' it; when no loop is kept, NFL keeps the value from the previous load.
                If Not dataOfLoops Is Nothing AndAlso dataOfLoops.Count > 0 AndAlso dataOfLoops(0).PHValue IsNot Nothing Then
                    NFL = dataOfLoops(0).PHValue.Length
                End If
                outputFileReader.Close()
                mHasData = True

                ' The display and selection flags are reset only on success; the Catch branch
                ' leaves them as they were.
                IsGraphDisplayed = False
                IsDataSelected = False
            Catch ex As Exception
                ' Loops parsed before the failure are dropped, so hasData and getLoadState both
                ' report no data.
                Trace.WriteLine("Failed to load output data", TraceEventType.Error.ToString)
                dataOfLoops.Clear()
                mHasData = False
                If outputFileReader IsNot Nothing Then outputFileReader.Close()
            End Try
        End Sub
#End Region

#Region "Accessor"
        Private _outputPath As String
        Public Property OutputPath As String
            Get
                Return _outputPath
            End Get
            Set(value As String)
                _outputPath = value
            End Set
        End Property

        Public Overrides Function getLoadState() As AbstractModel.ModelState
            ' a flag will be used here to indicate the data as loaded from the file
            If Me.mHasData Then
                Return AbstractModel.ModelState.COMPLETED
            Else
                Return AbstractModel.ModelState.NOT_STARTED
            End If
        End Function

        ''' <summary>
        ''' Each state getter maps one inherited flag to COMPLETED or NOT_STARTED; no other state is
        ''' returned.
        ''' </summary>
        Public Overrides Function getParameterSelectionState() As AbstractModel.ModelState
            If mIsDataSet Then
                Return AbstractModel.ModelState.COMPLETED
            Else
                Return AbstractModel.ModelState.NOT_STARTED
            End If
        End Function

        Public Overrides Function getDisplayState() As AbstractModel.ModelState
            If mIsDisplayed Then
                Return AbstractModel.ModelState.COMPLETED
            Else
                Return AbstractModel.ModelState.NOT_STARTED
            End If
        End Function

        Public Property Layer() As Double()
            Get
                Layer = mLayer
            End Get
            Set(ByVal Value As Double())
                mLayer = Value
            End Set
        End Property

        ''' <summary>
        ''' A new array is built from the list on each call, so changing its length or slots does
        ''' not change the stored loops.
        ''' </summary>
        Public ReadOnly Property LoopData As LoopResult()
            Get
                Return dataOfLoops.ToArray
            End Get
        End Property

        Public Property TimeSeriesSimData As IList(Of PointModelSimData)
#End Region

        ''' <summary>
        ''' The type is stored before the listeners are notified.
        ''' </summary>
        Public Sub selectAnalysisType(ByVal a As ANALYSIS_TYPE)
            Me.CurrentAnalysisType = a
            notifyAnalysisTypeListener()
        End Sub

        ''' <summary>
        ''' No range check: an index outside the list raises ArgumentOutOfRangeException from
        ''' List.Item.
        ''' </summary>
        Public Function getLoopResult(ByVal loopIndex As Integer) As LoopResult
            Return Me.dataOfLoops.Item(loopIndex)
        End Function

        Public Function getNumOfLoops() As Integer
            If Me.dataOfLoops Is Nothing Then
                Return 0
            Else
                Return Me.dataOfLoops.Count
            End If
        End Function

        ''' <summary>
        ''' Returns NFL rather than the length of the layer array, so 21 positions with 20 pH values
        ''' per loop gives 20; it returns 0 only while no "#Layers" row has been parsed.
        ''' </summary>
        Public Function getNumOfLayers() As Integer
            If Me.mLayer Is Nothing Then
                Return 0
            Else
                Return NFL
            End If
        End Function

        ''' <summary>
        ''' For History, indx selects a layer and the series runs over all loops against time;
        ''' scalar fields ignore indx. For Profile, indx selects a loop and the series runs over
        ''' layers against distance. A name that is not listed for the type returns Nothing.
        ''' </summary>
        Public Function getDataset(ByVal dataName As String, ByVal indx As Integer, ByVal type As ANALYSIS_TYPE,
                                   Optional specName As String = Nothing) As Series
            Dim result As Series = Nothing

            Select Case type
                Case ANALYSIS_TYPE.History
                    Select Case dataName
                        Case NameList.CORROSION_RATE
                            Return Me.getCorrosionRate()
                        Case NameList.PH_FROM_SIMULATION
                            Return Me.getPHOnLayer(indx)
                        Case NameList.POROSITY
                            Return Me.getPorosityOnLayer(indx)
                        Case NameList.CONCENTRATION
                            Return getConcentrationOnLayer(indx, specName)
                        Case NameList.FLUX
                            Return getFluxOnLayer(indx, specName)
                        Case NameList.CORROSION_ALLOWANCE
                            Return Me.getCorrosionAllowance()
                        Case NameList.OVERALL_CORROSION_RATE
                            Return Me.getOverallCR()
                        Case NameList.SUPER_SATURATION
                            Return Me.getSuperSaturation()
                        Case NameList.PRECIPITATION_RATE
                            Return Me.getPrecipitationRate()
                        Case NameList.SUPER_SATURATION_FeCO3
                            Return Me.getSuperSaturation_FeCO3()
                        Case NameList.SUPER_SATURATION_FeS
                            Return Me.getSuperSaturation_FeS()
                        Case NameList.PRECIPITATION_RATE_FECO3
                            Return Me.getPrecipitation_FeCO3()
                        Case NameList.PRECIPITATION_RATE_FES
                            Return Me.getPrecipitation_FeS()
                        Case NameList.BULK_CONCENTRATION
                            ' Bulk, scale-surface and steel-surface concentrations read fixed
                            ' layer indices 0, 1 and 2 and ignore indx.
                            Return getFreecorpConcentrationOnLayer(0, specName)
                        Case NameList.SCALE_SURFACE_CONCENTRATION
                            Return getFreecorpConcentrationOnLayer(1, specName)
                        Case NameList.STEEL_SURFACE_CONCENTRATION
                            Return getFreecorpConcentrationOnLayer(2, specName)
                    End Select
                Case ANALYSIS_TYPE.Profile
                    Select Case dataName
                        Case NameList.PH_FROM_SIMULATION
                            Return Me.getPHOnLoop(indx)
                        Case NameList.POROSITY
                            Return Me.getPorosityOnLoop(indx)
                        Case NameList.CONCENTRATION
                            Return getConcentrationOnLoop(indx, specName)
                        Case NameList.FLUX
                            Return getFluxOnLoop(indx, specName)
                    End Select
                Case Else
                    Return Nothing
            End Select
            Return Nothing
        End Function

        'change post processing unit for simulation time to unit "day" not "minute" to make it consistent with PointModel inner implementation
        Private Function converttoPostProcessingUnit(ByVal value As Double, ByVal dataName As String) As Double
            ' Distances go from meters to micrometers and times from minutes to days, so 2880
            ' stored minutes plot as 2 days; any other name leaves the value unchanged.
            Dim srcUnit As Unit = Nothing
            Dim targetUnit As Unit = Nothing

            Select Case dataName
                Case NameList.DISTANCE
                    srcUnit = Unit.METER
                    targetUnit = Unit.MICROMETER
                Case NameList.TIME
                    srcUnit = Unit.MINUTE
                    targetUnit = Unit.DAY
            End Select

            ' Each Case sets both units, so either one being set means both are; names that match
            ' no Case take the Else branch.
            If srcUnit IsNot Nothing Or targetUnit IsNot Nothing Then
                Return targetUnit.convertFrom(value, srcUnit, False)
            Else
                Return value
            End If
        End Function


        ''' <summary>
        ''' Returns -1 for an index outside the list instead of throwing; the time is returned in
        ''' stored minutes, not converted to days.
        ''' </summary>
        Public Function getSimulationTime(ByVal index As Integer) As Double
            If (Me.dataOfLoops Is Nothing) Then
                Return -1
            ElseIf index < 0 Or index >= dataOfLoops.Count Then
                Return -1
            End If

            Return dataOfLoops(index).Simulation_Time
        End Function

        ''' <summary>
        ''' Returns -1 when no layers are loaded or the index is out of range; otherwise the
        ''' position is converted to micrometers.
        ''' </summary>
        Public Function getDistance(ByVal index As Integer) As Double
            If (Layer Is Nothing) Then
                Return -1
            ElseIf index < 0 Or index >= Layer.Length Then
                Return -1
            End If

            Return converttoPostProcessingUnit(Layer(index), NameList.DISTANCE)
        End Function

        ''' <summary>
        ''' History getters share one pattern: one point per kept loop, x as time in days, y as the
        ''' chosen field, and Nothing when no loops are loaded.
        ''' </summary>
        Public Function getCorrosionRate() As Series
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            Else
                Dim loopCount As Integer = dataOfLoops.Count
                Dim dataArray As New System.Collections.ArrayList
                Dim tmpData As LoopResult
                For i As Integer = 0 To loopCount - 1
                    tmpData = dataOfLoops(i)
                    dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME), tmpData.Corrosion_Rate))
                Next

                Return New Series(dataArray, NameList.CORROSION_RATE)
            End If
        End Function

        ''' <summary>
        ''' Reachable only through getDataset; reads the single supersaturation field, which the
        ''' eight-field layout does not set.
        ''' </summary>
        Private Function getSuperSaturation() As Series
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            Else
                Dim loopCount As Integer = dataOfLoops.Count
                Dim dataArray As New System.Collections.ArrayList
                Dim tmpData As LoopResult
                For i As Integer = 0 To loopCount - 1
                    tmpData = dataOfLoops(i)
                    dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME), tmpData.Super_Saturation))
                Next

                Return New Series(dataArray, NameList.SUPER_SATURATION)
            End If
        End Function

        Public Function getSuperSaturation_FeCO3() As Series
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            Else
                ' Any failure while building the series returns Nothing instead of an exception;
                ' the FeCO3 and FeS fields are filled only by the eight-field layout.
                Try
                    Dim loopCount As Integer = dataOfLoops.Count
                    Dim dataArray As New System.Collections.ArrayList
                    Dim tmpData As LoopResult
                    For i As Integer = 0 To loopCount - 1
                        tmpData = dataOfLoops(i)
                        dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME), tmpData.Super_Saturation_FeCO3))
                    Next
                    Return New Series(dataArray, NameList.SUPER_SATURATION_FeCO3)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        End Function

        Public Function getSuperSaturation_FeS() As Series
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            Else
                Try
                    Dim loopCount As Integer = dataOfLoops.Count
                    Dim dataArray As New System.Collections.ArrayList
                    Dim tmpData As LoopResult
                    For i As Integer = 0 To loopCount - 1
                        tmpData = dataOfLoops(i)
                        dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME), tmpData.Super_Saturation_FeS))
                    Next
                    Return New Series(dataArray, NameList.SUPER_SATURATION_FeS)
                Catch ex As Exception
                    Return Nothing
                End Try

            End If
        End Function

        Public Function getPrecipitation_FeCO3() As Series
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            Else
                Try
                    Dim loopCount As Integer = dataOfLoops.Count
                    Dim dataArray As New System.Collections.ArrayList

                    Dim tmpData As LoopResult
                    For i As Integer = 0 To loopCount - 1

                        tmpData = dataOfLoops(i)
                        dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME), tmpData.Precipitation_Rate_FeCO3))
                    Next

                    Return New Series(dataArray, NameList.PRECIPITATION_RATE_FECO3)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        End Function
        Public Function getPrecipitation_FeS() As Series
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            Else
                Try
                    Dim loopCount As Integer = dataOfLoops.Count
                    Dim dataArray As New System.Collections.ArrayList

                    Dim tmpData As LoopResult
                    For i As Integer = 0 To loopCount - 1

                        tmpData = dataOfLoops(i)
                        dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME), tmpData.Precipitation_Rate_FeS))
                    Next

                    Return New Series(dataArray, NameList.PRECIPITATION_RATE_FES)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        End Function

        ''' <summary>
        ''' Reachable only through getDataset; Precipitation_Rate is filled only by the six-field
        ''' layout.
        ''' </summary>
        Private Function getPrecipitationRate() As Series
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            Else
                Dim loopCount As Integer = dataOfLoops.Count
                Dim dataArray As New System.Collections.ArrayList

                Dim tmpData As LoopResult
                For i As Integer = 0 To loopCount - 1

                    tmpData = dataOfLoops(i)
                    dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME), tmpData.Precipitation_Rate))
                Next

                Return New Series(dataArray, NameList.PRECIPITATION_RATE)
            End If
        End Function

        ''' <summary>
        ''' layerIndex indexes each loop's porosity array; a loop without porosity or with fewer
        ''' values raises an exception that goes to the caller, because this getter has no Try.
        ''' </summary>
        Public Function getPorosityOnLayer(ByVal layerIndex As Integer) As Series
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            Else
                Dim dataArray As New System.Collections.ArrayList
                Dim tmpData As LoopResult

                For loopIndx As Integer = 0 To dataOfLoops.Count - 1
                    tmpData = dataOfLoops(loopIndx)
                    dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME), tmpData.Porosity(layerIndex)))
                Next

                Return New Series(dataArray, NameList.POROSITY)
            End If
        End Function

        ''' <summary>
        ''' Plots porosity against layer position for one loop, for indices 0 to NFL - 2, which is
        ''' one point fewer than the pH profile: with NFL = 20 it plots indices 0 to 18. A bad loop
        ''' index or any other failure returns Nothing.
        ''' </summary>
        Public Function getPorosityOnLoop(ByVal loopIndex As Integer) As Series
            Try
                If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                    Return Nothing
                Else
                    Dim dataArray As New ArrayList
                    Dim tmpData As LoopResult
                    tmpData = dataOfLoops(loopIndex)
                    For i = 0 To NFL - 2
                        dataArray.Add(New Point2D(converttoPostProcessingUnit(Layer(i), NameList.DISTANCE), tmpData.Porosity(i)))
                    Next

                    Return New Series(dataArray, NameList.POROSITY)
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same pattern as the porosity history, reading each loop's pH at layerIndex; no Try, so a
        ''' short or missing pH array raises an exception to the caller.
        ''' </summary>
        Public Function getPHOnLayer(ByVal layerIndex As Integer) As Series
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            Else
                Dim dataArray As New System.Collections.ArrayList
                Dim tmpData As LoopResult
                For loopIndx As Integer = 0 To dataOfLoops.Count - 1
                    tmpData = dataOfLoops(loopIndx)
                    dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME), tmpData.PHValue(layerIndex)))
                Next

                Return New Series(dataArray, NameList.PH_FROM_SIMULATION)
            End If
        End Function

        ''' <summary>
        ''' Plots NFL points; if Layer or the loop's pH array is shorter than NFL, the whole series
        ''' becomes Nothing rather than a partial one.
        ''' </summary>
        Public Function getPHOnLoop(ByVal loopIndex As Integer) As Series
            Try
                If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                    Return Nothing
                Else
                    Dim dataArray As New ArrayList
                    Dim tmpData As LoopResult
                    tmpData = dataOfLoops(loopIndex)
                    For i = 0 To NFL - 1
                        dataArray.Add(New Point2D(converttoPostProcessingUnit(Layer(i), NameList.DISTANCE), tmpData.PHValue(i)))
                    Next
                    Return New Series(dataArray, NameList.PH_FROM_SIMULATION)
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The species is looked up before the loop count is checked, so an unknown name returns
        ''' Nothing at once; the lookup needs a loaded species list, since Array.IndexOf raises
        ''' ArgumentNullException on a null array.
        ''' </summary>
        Public Function getConcentrationOnLayer(ByVal layerIndex As Integer, ByVal specName As String) As Series
            'assume concentration and flux has the same order
            Dim speciesIndex As Integer = Array.IndexOf(speciesNames, specName)

            If speciesIndex = -1 Then
                'not found
                Return Nothing
            Else
                If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                    Return Nothing
                Else
                    Dim dataArray As New System.Collections.ArrayList
                    Dim tmpData As LoopResult
                    Dim mw As Double
                    For loopIndx As Integer = 0 To dataOfLoops.Count - 1
                        tmpData = dataOfLoops(loopIndx)
                        ' change unit from kmol/m3 to micromol/kg (Roberge2006)
                        mw = WaterSpecs.molecular_weight(Trim(specName))
                        ' Stored value × molecular weight × 1000; a stored 0.002 with a weight of
                        ' 50 plots as 100. Every loop must carry concentration rows, because a
                        ' loop without them has no array to index.
                        Dim concentration = (tmpData.Species_Concentration(speciesIndex)(layerIndex) * mw * 1000)
                        dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME),
                                                  concentration))
                    Next

                    Return New Series(dataArray, NameList.CONCENTRATION & ": " & specName)
                End If
            End If
        End Function

        ''' <summary>
        ''' Same value computation as getConcentrationOnLayer; layerIndex 0, 1 or 2 picks the series
        ''' label, and any other index builds the points and then returns Nothing.
        ''' </summary>
        Public Function getFreecorpConcentrationOnLayer(ByVal layerIndex As Integer, ByVal specName As String) As Series
            'assume concentration and flux has the same order
            Dim speciesIndex As Integer = Array.IndexOf(speciesNames, specName)

            If speciesIndex = -1 Then
                'not found
                Return Nothing
            Else
                If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                    Return Nothing
                Else
                    Dim dataArray As New System.Collections.ArrayList
                    Dim tmpData As LoopResult
                    Dim mw As Double
                    For loopIndx As Integer = 0 To dataOfLoops.Count - 1
                        tmpData = dataOfLoops(loopIndx)
                        ' change unit from kmol/m3 to micromol/kg (Roberge2006)
                        mw = WaterSpecs.molecular_weight(Trim(specName))
                        Dim concentration = tmpData.Species_Concentration(speciesIndex)(layerIndex) * mw * 1000
                        dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME),
                                                  concentration))
                    Next
                    Select Case layerIndex
                        Case 0
                            Return New Series(dataArray, NameList.BULK_CONCENTRATION & ": " & specName)
                        Case 1
                            Return New Series(dataArray, NameList.SCALE_SURFACE_CONCENTRATION & ": " & specName)
                        Case 2
                            Return New Series(dataArray, NameList.STEEL_SURFACE_CONCENTRATION & ": " & specName)
                    End Select

                End If
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' Declared without a return type, so it returns Object, which getDataset passes back as a
        ''' Series. There is no Try here, so a bad loop index raises ArgumentOutOfRangeException to
        ''' the caller.
        ''' </summary>
        Public Function getConcentrationOnLoop(ByVal loopIndex As Integer, ByVal specName As String)
            'assume concentration and flux has the same order
            Dim speciesIndex As Integer = Array.IndexOf(speciesNames, specName)

            If speciesIndex = -1 Then
                'not found
                Return Nothing
            Else
                If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                    Return Nothing
                Else
                    Dim dataArray As New ArrayList
                    Dim tmpData As LoopResult
                    Dim mw As Double
                    tmpData = dataOfLoops(loopIndex)
                    For i = 0 To NFL - 1
                        ' change unit from kmol/m3 to micromol/kg (Roberge2006)
                        mw = WaterSpecs.molecular_weight(Trim(specName))
                        Dim concentration = (tmpData.Species_Concentration(speciesIndex)(i) * mw * 1000)
                        dataArray.Add(New Point2D(converttoPostProcessingUnit(Layer(i), NameList.DISTANCE), concentration))
                    Next

                    Return New Series(dataArray, NameList.CONCENTRATION & ": " & specName)
                End If
            End If
        End Function

        ''' <summary>
        ''' Flux values are plotted as stored, with no molecular-weight scaling, unlike the
        ''' concentration getters.
        ''' </summary>
        Public Function getFluxOnLayer(ByVal layerIndex As Integer, ByVal specName As String) As Series
            'assume concentration and flux has the same order
            Dim speciesIndex As Integer = Array.IndexOf(speciesNames, specName)

            If speciesIndex = -1 Then
                'not found
                Return Nothing
            Else
                If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                    Return Nothing
                Else
                    Dim dataArray As New System.Collections.ArrayList
                    Dim tmpData As LoopResult
                    For loopIndx As Integer = 0 To dataOfLoops.Count - 1
                        tmpData = dataOfLoops(loopIndx)
                        dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME),
                                                  tmpData.Species_Flux(speciesIndex)(layerIndex)))
                    Next

                    Return New Series(dataArray, NameList.FLUX & ": " & specName)
                End If
            End If
        End Function

        ''' <summary>
        ''' Returns Object like getConcentrationOnLoop and plots NFL flux values of one species
        ''' against layer position in micrometers.
        ''' </summary>
        Public Function getFluxOnLoop(ByVal loopIndex As Integer, ByVal specName As String)
            'assume concentration and flux has the same order
            Dim speciesIndex As Integer = Array.IndexOf(speciesNames, specName)

            If speciesIndex = -1 Then
                'not found
                Return Nothing
            Else
                If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                    Return Nothing
                Else
                    Dim dataArray As New System.Collections.ArrayList
                    Dim tmpData As LoopResult
                    tmpData = dataOfLoops(loopIndex)
                    For i = 0 To NFL - 1
                        dataArray.Add(New Point2D(converttoPostProcessingUnit(Layer(i), NameList.DISTANCE), tmpData.Species_Flux(speciesIndex)(i)))
                    Next
                    Return New Series(dataArray, NameList.FLUX & ": " & specName)
                End If
            End If
        End Function

        ''' <summary>
        ''' Corrosion_Allowance and Overall_CorrosionRate are not filled by loadData, so these two
        ''' series carry whatever LoopResult holds without them.
        ''' </summary>
        Public Function getCorrosionAllowance() As Series
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            Else
                Dim loopCount As Integer = dataOfLoops.Count
                Dim dataArray As New System.Collections.ArrayList
                Dim tmpData As LoopResult
                For i As Integer = 0 To loopCount - 1

                    tmpData = dataOfLoops(i)
                    dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME), tmpData.Corrosion_Allowance))
                Next

                Return New Series(dataArray, NameList.CORROSION_ALLOWANCE)
            End If
        End Function

        Public Function getOverallCR() As Series
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            Else
                Dim loopCount As Integer = dataOfLoops.Count
                Dim dataArray As New System.Collections.ArrayList
                Dim tmpData As LoopResult
                For i As Integer = 0 To loopCount - 1

                    tmpData = dataOfLoops(i)
                    dataArray.Add(New Point2D(converttoPostProcessingUnit(tmpData.Simulation_Time, NameList.TIME), tmpData.Overall_CorrosionRate))
                Next

                Return New Series(dataArray, NameList.OVERALL_CORROSION_RATE)
            End If
        End Function

        ''' <summary>
        ''' Returns the value of the first loop whose time is strictly greater than simTime,
        ''' compared in stored minutes: with loops at 5, 10 and 15 and simTime 10, the value at 15
        ''' is returned. With no such loop, the function returns the Double default 0.
        ''' </summary>
        Public Function getScalingTendency(ByVal simTime As Double) As Double 'based on simulation time
            Dim loopCount As Integer = dataOfLoops.Count
            Dim tmpData As LoopResult
            For i As Integer = 0 To loopCount - 1
                tmpData = dataOfLoops(i)
                If (tmpData.Simulation_Time > simTime) Then
                    getScalingTendency = tmpData.Scaling_Tendency
                    Exit For
                End If
            Next
        End Function

        ''' <summary>
        ''' Same first-later-loop rule as getScalingTendency, returning corrosion rate; it overloads
        ''' the series getter of the same name.
        ''' </summary>
        Public Function getCorrosionRate(ByVal simTime As Double) As Double 'based on simulation time
            Dim loopCount As Integer = dataOfLoops.Count
            Dim tmpData As LoopResult
            For i As Integer = 0 To loopCount - 1
                tmpData = dataOfLoops(i)
                If (tmpData.Simulation_Time > simTime) Then
                    getCorrosionRate = tmpData.Corrosion_Rate
                    Exit For
                End If
            Next
        End Function

        ''' <summary>
        ''' Returns the stored array itself, so a caller that changes its elements also changes
        ''' later species lookups.
        ''' </summary>
        Public Function getSpeciesNames() As String()
            Return Me.speciesNames
        End Function

        Public Overrides Function getDescId() As String
            Return NameList.SINGLE_POINT_MODEL_RESULT_DESC
        End Function

        ''' <summary>
        ''' Writes a name row, then a unit row with units only in the time, corrosion rate and
        ''' precipitation columns. Data rows follow, one per loop, starting two rows below row. Time
        ''' is written in minutes as stored. The style ranges are fixed to A1:F1 and A2:F2 whatever
        ''' row and column are.
        ''' </summary>
        Public Overrides Function writeInExcel(sheet As Microsoft.Office.Interop.Excel.Worksheet, row As Integer, column As Integer) As Integer()
            ' The returned array holds the unit-row index and the starting column; it does not
            ' move past the data rows. With no loops, row and column come back unchanged and
            ' nothing is written.
            Dim indexArray() As Integer = New Integer() {row, column}
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return indexArray
            Else
                sheet.Cells(indexArray(0), indexArray(1)) = NameList.SIMU_TIME
                sheet.Cells(indexArray(0), indexArray(1) + 1) = NameList.CORROSION_RATE
                sheet.Cells(indexArray(0), indexArray(1) + 2) = NameList.PH
                sheet.Cells(indexArray(0), indexArray(1) + 3) = NameList.SUPER_SATURATION
                sheet.Cells(indexArray(0), indexArray(1) + 4) = NameList.PRECIPITATION_RATE
                sheet.Cells(indexArray(0), indexArray(1) + 5) = NameList.POROSITY
                sheet.Range("A1:F1").Style = "Heading 3"

                indexArray(0) += 1
                sheet.Cells(indexArray(0), indexArray(1)) = Unit.MINUTE.getName
                sheet.Cells(indexArray(0), indexArray(1) + 1) = Unit.MM_PER_YEAR.getName
                sheet.Cells(indexArray(0), indexArray(1) + 4) = Unit.KMOL_M2_S.getName
                sheet.Range("A2:F2").Style = "Heading 4"

                For i = 0 To dataOfLoops.Count - 1
                    Dim tmpData As LoopResult = dataOfLoops(i)
                    ' Data rows start one row below the unit row, so for row 1 the first loop
                    ' lands on row 3.
                    sheet.Cells(indexArray(0) + i + 1, indexArray(1)) = tmpData.Simulation_Time
                    sheet.Cells(indexArray(0) + i + 1, indexArray(1) + 1) = tmpData.Corrosion_Rate
                    sheet.Cells(indexArray(0) + i + 1, indexArray(1) + 2) = tmpData.PHValue
                    sheet.Cells(indexArray(0) + i + 1, indexArray(1) + 3) = tmpData.Super_Saturation
                    sheet.Cells(indexArray(0) + i + 1, indexArray(1) + 4) = tmpData.Precipitation_Rate
                    sheet.Cells(indexArray(0) + i + 1, indexArray(1) + 5) = tmpData.Porosity
                Next
                ' AutoFit covers columns A through H whatever column was passed in.
                sheet.Range("A1:H1").EntireColumn.AutoFit()
                Return indexArray
            End If
        End Function

        ''' <summary>
        ''' Corrosion rate of the last kept loop; with no loops, Last raises
        ''' InvalidOperationException.
        ''' </summary>
        Public Function getFinalCR() As Double
            Dim result As LoopResult = dataOfLoops.Last()
            Return result.Corrosion_Rate
        End Function

        ''' <summary>
        ''' The species and layer arrays are cloned, so both must be loaded first; the new list
        ''' holds the same LoopResult items, and the reader is shared, not reopened. OutputPath, NY,
        ''' mHasData and the display flags are not set on the clone.
        ''' </summary>
        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            Dim cloneObj As New SinglePointModelResult
            cloneObj.setCorrosionCase(getCorrosionCase())
            cloneObj.outputFileReader = outputFileReader
            cloneObj.mCorrosionResultName = mCorrosionResultName.Clone()
            cloneObj.NFL = Me.NFL
            cloneObj.speciesNames = speciesNames.Clone()
            cloneObj.mLayer = mLayer.Clone()
            cloneObj.dataOfLoops = New List(Of LoopResult)(dataOfLoops.ToArray())
            cloneObj.CurrentAnalysisType = CurrentAnalysisType
            Return cloneObj
        End Function

        ''' <summary>
        ''' Left empty, so a request for this report writes nothing.
        ''' </summary>
        Public Overrides Sub generateFlotoolsReport(path As String) ' ignore this request
        End Sub
    End Class
End Namespace
