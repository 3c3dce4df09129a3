' Runs a grid-based localized-corrosion simulation of a steel cross-section on a background thread
' and reports corrosion rate, pitting ratio and a pitting verdict to listeners. Per-cell arrays
' hold remaining metal, exposed-face counts and scale thickness, and exx/exy list the exposed
' cells that random picks draw from; AddUpdateCell, IsListed and RemoveCell keep that list and the
' face counts in step. startSimulation starts a thread on simulate, which runs
' SimulateMulticorpV3Model once per corrosion listener and then simulationfinished, which turns
' the largest pitting ratio and the depth into the verdict. The inputs come from
' onSimulationStateChange when the corrosion-type model finishes, and isCorrosionPossible only
' allows a run after identifyState has seen that model finished.
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports System.Threading
Namespace point
    Partial Public Class LocalizedCorrosionModel
        Inherits CorrosionModel
        Implements SimulationStateListener
#Region "Members"
        ''' <summary>
        ''' Largest pitting ratio sent to the plot in this run; reset by clearData and read by the
        ''' verdict in simulationfinished and stopSimulation.
        ''' </summary>
        Private _MaxPittingRatio As Double
        ''' <summary>
        ''' True while the step loop may go on; the loop leaves as soon as it reads False.
        ''' </summary>
        Private _SimulationRunning As Boolean
        ''' <summary>
        ''' Reference speed used as the divisor that turns CorrodedSpeed into Corrosion_Ratio and
        ''' turns plotted rates back into speed units; declared Object, so those divisions are late
        ''' bound.
        ''' </summary>
        Private _Default_Corroded_Speed As Object
        ''' <summary>
        ''' Corrosion rate read from the result model in onSimulationStateChange; it sets the floor
        ''' for early CR samples.
        ''' </summary>
        Private CorrodedSpeed As Double
        ''' <summary>
        ''' Count of live entries in exx/exy; entries sit at indexes 1..n and index 0 is not read by
        ''' the picks.
        ''' </summary>
        Private n As Long
        ''' <summary>
        ''' Column (exx) and row (exy) of each exposed cell the random picks choose from; the two
        ''' arrays are parallel and must always be changed together.
        ''' </summary>
        Private exx As Long()
        Private exy As Long()
        ''' <summary>
        ''' Remaining metal per cell, indexed (column, row) from 1, where row 1 is the surface and
        ''' larger rows are deeper; starts at 10 and goes to zero or below when the cell dissolves.
        ''' </summary>
        Private iron As Long(,)
        ''' <summary>
        ''' Number of exposed faces per cell; each dissolution pick removes four times this count.
        ''' </summary>
        Private sides As Long(,)
        ''' <summary>
        ''' Scale thickness per cell; at 10 or more a dissolved cell counts as covered, and below
        ''' that it damps dissolution.
        ''' </summary>
        Private feco3 As Long(,)
        ''' <summary>
        ''' Which face of an intact cell is exposed, so that covering a neighbour with scale
        ''' subtracts each face from sides only once.
        ''' </summary>
        Private RightSide As Boolean(,)
        Private LeftSide As Boolean(,)
        Private TopSide As Boolean(,)
        Private BottomSide As Boolean(,)
        ''' <summary>
        ''' Deepest row reached by any picked cell; used as pit depth for the penetration rate and
        ''' for the shallow-pit verdict.
        ''' </summary>
        Private YMax As Double
        ''' <summary>
        ''' The case's model registered under the corrosion model type; its simulation duration sets
        ''' the run length.
        ''' </summary>
        Private ReadOnly Property _mModel As AbstractModel
            Get
                Return getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            End Get
        End Property
        ''' <summary>
        ''' Kept in the parameter list rather than a field, so a value set here is what every later
        ''' read sees.
        ''' </summary>
        Public Property ScalingTendency As Double
            Get
                Return Me.getParameter(NameList.SCALING_TENDENCY).getDoubleValue
            End Get
            Set(ByVal value As Double)
                Me.getParameter(NameList.SCALING_TENDENCY).setValue(value, True, True, False, False)
            End Set
        End Property
        Public ReadOnly Property MaxPittingRatio As Double
            Get
                Return _MaxPittingRatio
            End Get
        End Property
#End Region
#Region "Constructors"
        ''' <summary>
        ''' Both constructors pass to the two-argument constructor with the localized corrosion
        ''' model name; this one passes no case.
        ''' </summary>
        Sub New()
            MyClass.New(Nothing, NameList.MODEL_NAME_LOCALIZED_CORROSION)
        End Sub
        Sub New(ByRef cc As AbstractCase)
            MyClass.New(cc, NameList.MODEL_NAME_LOCALIZED_CORROSION)
        End Sub
#End Region
#Region "Simulation"
        ''' <summary>
        ''' Runs the simulation in passes of doubling length. Each step may grow scale at one random
        ''' exposed cell, then dissolves metal at another random exposed cell and updates the
        ''' exposed list; every 50 steps loose fragments are swept out, and every 1000 steps a
        ''' corrosion rate CR and penetration rate PR are sampled from the dissolved-cell count l
        ''' and the depth YMax.
        ''' </summary>
        Private Sub SimulateMulticorpV3Model()
            mPR.Clear()
            mCR.Clear()
            ' Depth starts at row 1, the surface.
            YMax = 1
            ' Room for candidates at indexes 0..50000, so n must stay at or below 50000.
            ReDim exx(50000), exy(50000)
            ' Bounds run from 0, which is left unused so that index 0 can mean the grid edge in
            ' the neighbour tests below.
            ReDim iron(DefaultAnimationWidth, DefaultAnimationHeight)
            ReDim sides(DefaultAnimationWidth, DefaultAnimationHeight)
            ReDim feco3(DefaultAnimationWidth, DefaultAnimationHeight)
            ReDim RightSide(DefaultAnimationWidth, DefaultAnimationHeight)
            ReDim LeftSide(DefaultAnimationWidth, DefaultAnimationHeight)
            ReDim TopSide(DefaultAnimationWidth, DefaultAnimationHeight)
            ReDim BottomSide(DefaultAnimationWidth, DefaultAnimationHeight)
            Dim ew As System.Random
            Dim progress As Double
            Dim trep(DefaultAnimationHeight - 1), Prev_Corr_Grains(DefaultAnimationHeight - 1) As Long
            Dim Prev_depth(DefaultAnimationHeight - 1), count As Integer
            ' CR and PR hold one slot per 1000 steps, indexed by step / 1000.
            Dim CR(3500000), PR(3500000) As Double
            Dim Corr_grain, Prev_Corr_Grain As Long
            Dim D_Corr_Grain As Long = 0
            Dim Curve_Cosmetic_Factor As Integer = 10
            Dim Initial_Corr_rate As Double = 0
            Dim i_j1, i_j2, m_j1, m_j2 As Long
            Dim Corr_Grains As Long
            Dim SimulationX_Y(4) As Long
            Dim CorrosionFactor As Integer = 4
            Dim Initial_Width As Integer = 10
            Dim Corr_Values As Integer = 1
            Dim SimulationTime As Double = _mModel.getParameter(NameList.SIMU_DURATION).getDoubleValue
            ' Steps in the first pass: 200 per simulated time unit, so a duration of 48 gives 9600
            ' steps; each later pass doubles this.
            Dim Circle_Time As Long = 200 * SimulationTime
            ' Floor for early CR samples. Plotted rates are divided by 260 /
            ' _Default_Corroded_Speed, so the floor shows on the plot as CorrodedSpeed itself; a
            ' speed of 2 with a reference of 1 gives 520, plotted as 2.
            Dim Corrosion_Ratio As Double = (260 * CorrodedSpeed) / _Default_Corroded_Speed
            notifyToClearChart()
            Dim c_grain As Long = 0
            Dim Max_Corr_Diff, i As Integer
            Dim k As Long
            Dim Prev_Xsr, Prev_Ysr, Pres_Xsr, Pres_Ysr As Long
            Dim t1, t2 As Double
            Dim j As Integer
            Dim lolo, loloi, cz As Double
            Dim loli As Long
            Dim lolang As Long
            Dim m1, m2, m3, m4, m5, l, Initial, MaxDepth, MaxDepth1, k1, k2, k3, k4, k5, k6, k7, k8, k9, k10 As Long
            Dim In_Fin, out_fin, bul, bul1, bul2, bul3, pass_In, pass_Out As Boolean
            Dim l1, MaxNoTime, Pres_Corr_Dist, Prev_Corr_Dist As Integer
            Dim i1, m6, i2, m7, j1, j2 As Double
            Dim k11, k22, k33, time_maxpit, depth_maxpit As Integer
            Dim Max_Xsr, Time_Xsr As Long
            Dim Max_Corr_Prob As Double
            Dim _Avg_time_maxpit, _Avg_depth_maxpit, _avgtime_min As Double
            Try
                notifyToRefreshAnimation()

                Me._SimulationRunning = True

                UpdateStatus("Simulation running...")

                ' At the start every surface cell is a candidate: entry i maps to cell (i, 1).
                n = DefaultAnimationWidth
                Max_Corr_Prob = 0
                For i = 1 To DefaultAnimationWidth
                    exx(i) = i
                    exy(i) = 1
                Next

                ' Every cell starts with 10 units of metal, no scale and no exposed faces.
                For m6 = 1 To DefaultAnimationWidth
                    For j = 1 To DefaultAnimationHeight
                        iron(m6, j) = Initial_Width
                        sides(m6, j) = 0
                        LeftSide(m6, j) = False
                        RightSide(m6, j) = False
                        TopSide(m6, j) = False
                        BottomSide(m6, j) = False
                        feco3(m6, j) = 0
                    Next
                Next
                ' Only the top face of each surface cell is exposed, so sides is 1 across row 1,
                ' though no side flag is set for that face.
                For m6 = 1 To DefaultAnimationWidth
                    sides(m6, 1) = 1
                Next

                ' Clears the rolling sample history, whose newest entry is kept at index 1.
                For i = 0 To 399
                    trep(i) = 0
                    Prev_Corr_Grains(i) = 0
                    Prev_depth(i) = 0
                Next
                notifyAnimationToDrawString("Steel Specimen", New Point2D(DefaultAnimationWidth * 0.33, DefaultAnimationHeight * 0.85))

                ' One generator for the whole run; it is time-seeded, so repeated runs differ.
                ew = New Random
                Do
                    ' i_j2 is set to 1 only here and not changed after, so every pass restarts the
                    ' step counter at 1 and later passes overwrite the CR and PR slots of earlier
                    ' ones.
                    If D_Corr_Grain = 0 Then i_j2 = 1
                    m_j1 = i_j2
                    ' Pass lengths run Circle_Time, 2 x Circle_Time, 4 x Circle_Time and so on.
                    m_j2 = Circle_Time * (2 ^ D_Corr_Grain)
                    For i_j1 = m_j1 To m_j2
                        ' While paused the loop only polls the state once a second; no step work
                        ' happens.
                        Do While mSimuState = CorrosionModel.SIMULATION_STATE.paused
                            Thread.Sleep(1000)
                        Loop
                        ' Reports the progress computed at the most recent sample.
                        If i_j1 Mod 1000 = 0 Then
                            ShowProgress(progress)
                        End If
                        ' Leaving here still runs the Finally block, which reports full progress.
                        If Not _SimulationRunning Then
                            Exit Sub
                        End If
                        ' Every 50 steps, tries to advance Corr_Values, the row down to which
                        ' cells have been swept out of the candidate list.
                        If i_j1 Mod 50 = 0 Then
                            bul = False
                            j2 = 0
                            k2 = 0
                            ' The search starts just below the swept front, capped at the last
                            ' row.
                            j2 = Corr_Values + 1
                            If j2 > DefaultAnimationHeight Then j2 = DefaultAnimationHeight
                            ' Finds the first row, from Corr_Values + 1 downward, where column 1
                            ' is intact both in that row and in the next, or stops at the last row.
                            Do Until j2 >= DefaultAnimationHeight OrElse (iron(1, j2) > 0 And iron(1, j2 + 1) > 0)

                                j2 = j2 + 1
                            Loop
                            ' Steps back three rows from the intact band found, so the scan below
                            ' tests rows that may have been cut loose above it.
                            j2 = j2 - 3
                            Do
                                ' Gives up once the tested row is at or above the swept front.
                                If j2 > Corr_Values Then
                                    k2 = 1
                                    Do
                                        ' Walks row j2 left to right. An intact cell is cleared
                                        ' only in one of three patterns where cells below and
                                        ' beside it are gone; any other intact cell stops the
                                        ' walk, as does one in column 1, within two columns of the
                                        ' right edge, or too near the top or bottom rows.
                                        If iron(k2, j2) > 0 Then
                                            If j2 + 2 < DefaultAnimationHeight And k2 + 2 < DefaultAnimationWidth And k2 - 1 > 0 And j2 - 1 > 0 Then
                                                ' First pattern: below and right are gone, so only
                                                ' this cell is cleared.
                                                If iron(k2, j2 + 1) <= 0 And iron(k2 + 1, j2) <= 0 Then
                                                    iron(k2, j2) = 0
                                                    k2 = k2 + 1
                                                ElseIf iron(k2, j2 + 1) <= 0 And iron(k2 + 1, j2 + 1) <= 0 And iron(k2 + 2, j2) <= 0 Then
                                                    iron(k2, j2) = 0
                                                    iron(k2 + 1, j2) = 0
                                                    k2 = k2 + 2
                                                ElseIf iron(k2, j2 + 2) <= 0 And iron(k2 + 1, j2) <= 0 And iron(k2 + 1, j2 + 1) <= 0 And iron(k2 - 1, j2 + 1) <= 0 Then
                                                    iron(k2, j2) = 0
                                                    iron(k2, j2 + 1) = 0
                                                    k2 = k2 + 1
                                                Else
                                                    Exit Do
                                                End If
                                            Else
                                                Exit Do
                                            End If
                                        Else
                                            ' Dissolved cells never stop the walk.
                                            k2 = k2 + 1
                                        End If
                                    Loop While Not k2 = DefaultAnimationWidth
                                    ' Reaching the last column means every intact cell in the row
                                    ' was a loose fragment, so rows from the front down to j2 are
                                    ' swept.
                                    If k2 = DefaultAnimationWidth Then

                                        For i1 = Corr_Values To j2
                                            For m6 = 1 To DefaultAnimationWidth
                                                ' Cells with metal at zero or above, which includes
                                                ' intact ones, are painted as solution and removed
                                                ' by moving the last entry into their slot; each
                                                ' removal also adds one to the dissolved count l,
                                                ' raising later CR samples.
                                                If iron(m6, i1) >= 0 Then

                                                    notifyAnimationToDraw(Colors.Aqua, New XRectangle2D(Prev_Xsr + m6, Prev_Ysr + i1, 2, 1))

                                                    i = 1
                                                    Do Until i > n
                                                        If exx(i) = m6 And exy(i) = i1 Then

                                                            exx(i) = exx(n)
                                                            exy(i) = exy(n)
                                                            n = n - 1
                                                            l = l + 1
                                                            Exit Do
                                                        End If
                                                        i = i + 1
                                                    Loop
                                                End If
                                                ' Scale-covered cells are swept the same way; a cell
                                                ' meeting both tests is counted only once, because
                                                ' the second search no longer finds it.
                                                If feco3(m6, i1) >= Initial_Width Then
                                                    notifyAnimationToDraw(Colors.Aqua, New XRectangle2D(Prev_Xsr + m6, Prev_Ysr + i1, 2, 1))
                                                    i = 1
                                                    Do Until i > n
                                                        If exx(i) = m6 And exy(i) = i1 Then

                                                            exx(i) = exx(n)
                                                            exy(i) = exy(n)
                                                            n = n - 1
                                                            l = l + 1
                                                            Exit Do
                                                        End If
                                                        i = i + 1
                                                    Loop
                                                End If
                                            Next
                                        Next
                                        ' The front moves to j2, so the next sweep starts below
                                        ' it.
                                        Corr_Values = j2
                                        bul = True

                                    Else
                                        ' The walk stopped on an intact cell, so the scan retries
                                        ' two rows higher.
                                        If iron(k2, j2) > 0 Then
                                            j2 = j2 - 2
                                        Else
                                            bul = True
                                        End If
                                    End If
                                Else
                                    bul = True
                                End If
                            Loop While Not bul = True
                        End If
                        ' Especification of cells where corrosion may start
                        loli = 4
                        ' Identification of location where corrosion may start
                        lolang = ew.NextDouble * n
                        ' The product is rounded to the nearest whole number when stored in a
                        ' Long, giving 0..n; 0 is moved to 1, so every index from 1 to n can be
                        ' chosen.
                        If lolang < 1 Then lolang = 1
                        m4 = exx(lolang)
                        m5 = exy(lolang)
                        ' Scale growth per pick ramps with the square of the step, then holds at 8
                        ' x (ScalingTendency + 0.25). With ScalingTendency 0 the ramp scale is
                        ' 30000 / 1.953125 = 15360 and the switch comes at 30720 steps; at step
                        ' 7680 a pick adds 2 x 0.25 x 4 x 0.25 = 0.5, just before the switch it
                        ' adds 8, and after it 2.
                        If i_j1 > (60000 / ((1 + ScalingTendency + 0.25) ^ 3)) Then
                            feco3(m4, m5) = feco3(m4, m5) + 2 * (ScalingTendency + 0.25) * loli
                        Else
                            feco3(m4, m5) = feco3(m4, m5) + 2 * (ScalingTendency + 0.25) * loli * (i_j1 ^ 2) / ((30000 / ((1 + ScalingTendency + 0.25) ^ 3)) ^ 2)
                        End If
                        ' Below 10 units the scale covers nothing yet, so only the dissolution
                        ' step runs.
                        If feco3(m4, m5) < 10 Then GoTo 16
                        i1 = 0
                        i2 = 0
                        ' Walks upward from the picked cell: dissolved cells passed are covered
                        ' (counted by i1), intact ones are passed over (counted by i2). The walk
                        ' ends at the top row, after 10 covered cells, or when covering one more
                        ' cell would need more scale than the picked cell holds.
                        Do
                            If (m5 - i1 - i2) > 0 Then
                                ' A covered cell is painted red as scale.
                                If iron(m4, m5 - i1 - i2) <= 0 Then
                                    notifyAnimationToDraw(Colors.Red, New XRectangle2D(m4 + Prev_Xsr, m5 - i1 - i2 + Prev_Ysr, 2, 1))


                                    ' The picked cell keeps its own accumulated scale; cells above
                                    ' it get exactly 10, the covering threshold.
                                    If i1 <> 0 Or i2 <> 0 Then

                                        feco3(m4, m5 - i1 - i2) = 10      'take on the maximum thickness in corroded area

                                    End If


                                    ' Each intact neighbour whose face toward this cell was
                                    ' exposed loses that face, so later picks remove less of it;
                                    ' the flag stops a face from being subtracted twice.
                                    If m4 - 1 > 0 Then
                                        If iron(m4 - 1, m5 - i1 - i2) > 0 Then
                                            If RightSide(m4 - 1, m5 - i1 - i2) Then
                                                RightSide(m4 - 1, m5 - i1 - i2) = False
                                                sides(m4 - 1, m5 - i1 - i2) = sides(m4 - 1, m5 - i1 - i2) - 1
                                            End If
                                        End If
                                    End If
                                    If m4 + 1 <= DefaultAnimationWidth Then
                                        If iron(m4 + 1, m5 - i1 - i2) > 0 Then
                                            If LeftSide(m4 + 1, m5 - i1 - i2) Then
                                                LeftSide(m4 + 1, m5 - i1 - i2) = False
                                                sides(m4 + 1, m5 - i1 - i2) = sides(m4 + 1, m5 - i1 - i2) - 1
                                            End If
                                        End If
                                    End If
                                    If m5 - i1 - i2 - 1 > 0 Then
                                        If iron(m4, m5 - i1 - i2 - 1) > 0 Then
                                            If BottomSide(m4, m5 - i1 - i2 - 1) Then
                                                BottomSide(m4, m5 - i1 - i2 - 1) = False
                                                sides(m4, m5 - i1 - i2 - 1) = sides(m4, m5 - i1 - i2 - 1) - 1
                                            End If
                                        End If
                                    End If
                                    If m5 - i1 - i2 + 1 <= DefaultAnimationHeight Then
                                        If iron(m4, m5 - i1 - i2 + 1) > 0 Then
                                            If TopSide(m4, m5 - i1 - i2 + 1) Then
                                                TopSide(m4, m5 - i1 - i2 + 1) = False
                                                sides(m4, m5 - i1 - i2 + 1) = sides(m4, m5 - i1 - i2 + 1) - 1
                                            End If
                                        End If
                                    End If

                                    ' The stop test runs after this count changes: with
                                    ' ScalingTendency 0 and scale 30 it gives 2 x 10 x 1.2 = 24
                                    ' after one covered cell and 43.2 after two, so two cells are
                                    ' covered. A larger ScalingTendency slows the 1.2 growth and
                                    ' lets the same scale cover more cells.
                                    i1 = i1 + 1
                                    If i1 > MaxNoTime Then
                                        MaxNoTime = i1
                                    End If
                                Else
                                    ' Intact cells cover nothing but still move the walk upward.
                                    i2 = i2 + 1
                                    If i2 > MaxDepth1 Then
                                        MaxDepth1 = i2
                                    End If
                                End If
                            Else
                                Exit Do
                            End If
                        Loop While Not (((i1 + 1) * 10 * (1.2 ^ (i1 * (1 - ScalingTendency))) > feco3(m4, m5)) Or i1 = 10)
16:
                        ' Dissolution pick, rounded and clamped like the scale pick.
                        m1 = ew.NextDouble * n
                        If m1 < 1 Then m1 = 1
                        m2 = exx(m1)
                        m3 = exy(m1)
                        ' Metal removed is 4 per exposed face; a listed cell whose faces were all
                        ' covered by scale has sides 0 and loses nothing.
                        loli = CorrosionFactor * sides(m2, m3)
                        iron(m2, m3) = iron(m2, m3) - loli
                        ' Once below 10, the cell loses a second amount scaled by (10 - feco3) /
                        ' 10. With one face and no scale, 10 drops to 6 and then to 2; with scale
                        ' 5 it drops to 6 and then to 4; with scale 10 the second amount is zero.
                        If iron(m2, m3) < Initial_Width Then iron(m2, m3) = iron(m2, m3) - (loli * (10 - feco3(m2, m3)) / 10)
                        ' Depth counts the picked row even when the cell is not yet dissolved.
                        If m3 > YMax Then
                            YMax = m3
                        End If
                        ' Neighbours: j1 below, k1 above, k7 right, k8 left. Pres_Xsr and Pres_Ysr
                        ' place drawing one column left and one row up from the cell, plus the
                        ' Prev offsets.
                        j1 = m3 + 1
                        k1 = m3 - 1
                        k7 = m2 + 1
                        k8 = m2 - 1

                        Pres_Xsr = Prev_Xsr + k8
                        Pres_Ysr = Prev_Ysr + k1
                        In_Fin = False
                        out_fin = False
                        pass_Out = False
                        pass_In = False

                        ' Each flag is true when that side is the grid edge or a neighbour with
                        ' metal below zero; a neighbour at exactly zero does not count, and the
                        ' bottom edge never does, since out_fin stays False in the last row.
                        If k1 = 0 Then
                            In_Fin = True
                        End If
                        If k1 > 0 Then
                            If iron(m2, k1) < 0 Then
                                In_Fin = True

                            End If
                        End If
                        If j1 < DefaultAnimationHeight + 1 Then
                            If iron(m2, j1) < 0 Then
                                out_fin = True

                            End If
                        End If
                        If k8 = 0 Then
                            pass_Out = True
                        End If
                        If k8 > 0 Then
                            If iron(k8, m3) < 0 Then
                                pass_Out = True

                            End If
                        End If
                        If k7 = DefaultAnimationWidth + 1 Then
                            pass_In = True

                        End If
                        If k7 < DefaultAnimationWidth + 1 Then
                            If iron(k7, m3) < 0 Then
                                pass_In = True
                            End If
                        End If
                        ' A cell open on all four sides is detached: it leaves the list and counts
                        ' as dissolved without changing its metal or its neighbours.
                        If In_Fin And out_fin And pass_Out And pass_In Then
                            RemoveCell(m1, Pres_Xsr, Pres_Ysr)
                            l = l + 1
                            ' Every 1000th step records a sample: the history shifts down one
                            ' slot, then CR = l x 600 / step and PR = YMax x 500000 / step. At
                            ' step 5000 with l 20 and YMax 3 this gives CR 2.4 and PR 300.
                            If i_j1 Mod 1000 = 0 Then
                                For l1 = 400 To 2 Step -1
                                    trep(l1) = trep(l1 - 1)
                                    Prev_Corr_Grains(l1) = Prev_Corr_Grains(l1 - 1)
                                    Prev_depth(l1) = Prev_depth(l1 - 1)
                                Next
                                trep(1) = i_j1
                                Prev_Corr_Grains(1) = l
                                Prev_depth(1) = YMax
                                ' The slot index is exact because the step is a multiple of 1000.
                                CR(i_j1 / 1000) = (Prev_Corr_Grains(1) * 600) / trep(1)
                                PR(i_j1 / 1000) = (Prev_depth(1) * 500000) / trep(1)
                                ' Calculation of simulation value time to display on graph
                                progress = (i_j1 - 1) / (Circle_Time * (2 ^ D_Corr_Grain))
                                ' During the first Curve_Cosmetic_Factor samples CR is raised to
                                ' Corrosion_Ratio, and at every sample PR is kept at least equal
                                ' to CR, so PR / CR is at least 1 whenever CR is positive.
                                If CR(i_j1 / 1000) < Corrosion_Ratio And i_j1 / 1000 < Curve_Cosmetic_Factor Then
                                    CR(i_j1 / 1000) = Corrosion_Ratio
                                    If PR(i_j1 / 1000) < CR(i_j1 / 1000) Then
                                        PR(i_j1 / 1000) = CR(i_j1 / 1000)
                                    End If
                                End If
                                If PR(i_j1 / 1000) < CR(i_j1 / 1000) Then
                                    PR(i_j1 / 1000) = CR(i_j1 / 1000)
                                End If
                            End If
                            GoTo 17
                        End If

                        ' An intact cell stays listed; only a sample may be taken.
                        If iron(m2, m3) > 0 Then

                            If i_j1 Mod 1000 = 0 Then
                                For l1 = 400 To 2 Step -1
                                    trep(l1) = trep(l1 - 1)
                                    Prev_Corr_Grains(l1) = Prev_Corr_Grains(l1 - 1)
                                    Prev_depth(l1) = Prev_depth(l1 - 1)
                                Next
                                trep(1) = i_j1
                                Prev_Corr_Grains(1) = l
                                Prev_depth(1) = YMax
                                CR(i_j1 / 1000) = (Prev_Corr_Grains(1) * 600) / trep(1)
                                PR(i_j1 / 1000) = (Prev_depth(1) * 500000) / trep(1)
                                ' Calculation of simulation value time to display on graph
                                progress = (i_j1 - 1) / (Circle_Time * (2 ^ D_Corr_Grain))

                                ' The empty Then covers samples past the window and samples
                                ' already above the floor, since And binds before Or; a sample
                                ' exactly at slot 10 is floored by neither branch.
                                If i_j1 / 1000 > Curve_Cosmetic_Factor Or CR(i_j1 / 1000) > Corrosion_Ratio And i_j1 / 1000 < Curve_Cosmetic_Factor Then
                                ElseIf CR(i_j1 / 1000) < Corrosion_Ratio And i_j1 / 1000 < Curve_Cosmetic_Factor Then
                                    CR(i_j1 / 1000) = Corrosion_Ratio
                                    If PR(i_j1 / 1000) < CR(i_j1 / 1000) Then
                                        PR(i_j1 / 1000) = CR(i_j1 / 1000)
                                    End If
                                End If
                                If PR(i_j1 / 1000) < CR(i_j1 / 1000) Then
                                    PR(i_j1 / 1000) = CR(i_j1 / 1000)
                                End If
                            End If
                        Else
                            ' The cell has dissolved.
                            If iron(m2, m3) <= 0 Then
                                If m3 > YMax Then
                                    YMax = m3
                                End If
                                ' A dissolved cell covered by scale stays in the list, is painted
                                ' red and is not counted, so later picks of it only take samples.
                                If feco3(m2, m3) >= Initial_Width Then
                                    notifyAnimationToDraw(Colors.Red, New XRectangle2D(Pres_Xsr, Pres_Ysr, 1, 1))


                                    If i_j1 Mod 1000 = 0 Then
                                        For l1 = 400 To 2 Step -1
                                            trep(l1) = trep(l1 - 1)
                                            Prev_Corr_Grains(l1) = Prev_Corr_Grains(l1 - 1)
                                            Prev_depth(l1) = Prev_depth(l1 - 1)
                                        Next
                                        trep(1) = i_j1
                                        Prev_Corr_Grains(1) = l
                                        Prev_depth(1) = YMax
                                        CR(i_j1 / 1000) = (Prev_Corr_Grains(1) * 600) / trep(1)
                                        PR(i_j1 / 1000) = (Prev_depth(1) * 500000) / trep(1)
                                        ' Calculation of simulation value time to display on graph
                                        progress = (i_j1 - 1) / (Circle_Time * (2 ^ D_Corr_Grain))

                                        If i_j1 / 1000 > Curve_Cosmetic_Factor Or CR(i_j1 / 1000) > Corrosion_Ratio And i_j1 / 1000 < Curve_Cosmetic_Factor Then
                                        ElseIf CR(i_j1 / 1000) < Corrosion_Ratio And i_j1 / 1000 < Curve_Cosmetic_Factor Then
                                            CR(i_j1 / 1000) = Corrosion_Ratio
                                            If PR(i_j1 / 1000) < CR(i_j1 / 1000) Then
                                                PR(i_j1 / 1000) = CR(i_j1 / 1000)
                                            End If
                                        End If
                                        If PR(i_j1 / 1000) < CR(i_j1 / 1000) Then
                                            PR(i_j1 / 1000) = CR(i_j1 / 1000)
                                        End If
                                    End If
                                Else
                                    ' An uncovered dissolved cell is counted in l, leaves the
                                    ' list, and gives each in-grid neighbour a face exposed toward
                                    ' it.
                                    l = l + 1
                                    If i_j1 Mod 1000 = 0 Then
                                        For l1 = 400 To 2 Step -1
                                            trep(l1) = trep(l1 - 1)
                                            Prev_Corr_Grains(l1) = Prev_Corr_Grains(l1 - 1)
                                            Prev_depth(l1) = Prev_depth(l1 - 1)
                                        Next
                                        trep(1) = i_j1
                                        Prev_Corr_Grains(1) = l
                                        Prev_depth(1) = YMax
                                        CR(i_j1 / 1000) = (Prev_Corr_Grains(1) * 600) / trep(1)
                                        PR(i_j1 / 1000) = (Prev_depth(1) * 500000) / trep(1)
                                        ' Calculation of simulation value time to display on graph
                                        progress = (i_j1 - 1) / (Circle_Time * (2 ^ D_Corr_Grain))

                                        If i_j1 / 1000 > Curve_Cosmetic_Factor Or CR(i_j1 / 1000) > Corrosion_Ratio And i_j1 / 1000 < Curve_Cosmetic_Factor Then
                                        ElseIf CR(i_j1 / 1000) < Corrosion_Ratio And i_j1 / 1000 < Curve_Cosmetic_Factor Then
                                            CR(i_j1 / 1000) = Corrosion_Ratio
                                            If PR(i_j1 / 1000) < CR(i_j1 / 1000) Then
                                                PR(i_j1 / 1000) = CR(i_j1 / 1000)
                                            End If
                                        End If
                                        If PR(i_j1 / 1000) < CR(i_j1 / 1000) Then
                                            PR(i_j1 / 1000) = CR(i_j1 / 1000)
                                        End If
                                    End If
                                    RemoveCell(m1, Pres_Xsr, Pres_Ysr)
                                    ' AddUpdateCell lists a neighbour only if it is intact, has no
                                    ' exposed face yet and is not already listed, and then raises
                                    ' its sides by one; the side flag is set here whether or not
                                    ' the neighbour is intact.
                                    If j1 <= DefaultAnimationHeight Then
                                        AddUpdateCell(m2, j1)
                                        TopSide(m2, j1) = True
                                    End If
                                    If k1 >= 1 Then
                                        AddUpdateCell(m2, k1)
                                        BottomSide(m2, k1) = True
                                    End If
                                    If k8 >= 1 Then
                                        AddUpdateCell(k8, m3)
                                        RightSide(k8, m3) = True
                                    End If
                                    If k7 <= DefaultAnimationWidth Then
                                        AddUpdateCell(k7, m3)
                                        LeftSide(k7, m3) = True
                                    End If

                                End If
                            End If
                        End If
17:
                        lolo = 100
                        ' Plotting starts after 2000 steps and uses the sample just taken; both
                        ' rates are divided by 260 / _Default_Corroded_Speed, and time is progress
                        ' x SimulationTime.
                        If i_j1 > 2000 Then
                            If i_j1 Mod 1000 = 0 Then
                                notifyToUpdatePlot(CR(i_j1 / 1000) / (260 / _Default_Corroded_Speed), PR(i_j1 / 1000) / (260 / _Default_Corroded_Speed), progress * SimulationTime, YMax)
                            End If
                        End If

                        ' With fewer than two candidates the pass ends, and the check after the
                        ' pass then ends the run.
                        If n < 2 Then Exit For
                    Next
                    ' After a full pass i_j1 is one past the pass end, so i_j1 / 1000 - 1 rounds
                    ' to the last sample. For example, 9601 gives 8.601, which is read as CR(9).
                    ' A pass of under 500 steps (under 2.5 time units) has no sample and reads CR(0).
                    ' Another pass runs only while that rate is at least DefaultAnimationHeight
                    ' and at least two candidates remain.
                    If i_j1 > 5000 And CR(Math.Max(i_j1 / 1000 - 1, 0)) < DefaultAnimationHeight Then Exit Do
                    If n < 2 Then Exit Do
                    D_Corr_Grain = D_Corr_Grain + 1
                Loop While (Not CR(Math.Max(i_j1 / 1000 - 1, 0)) < DefaultAnimationHeight)

                ' Reached only when the pass loop ends without error.
                _SimulationRunning = False

                UpdateStatus("Simulation finished", 5)
            Catch ex As Exception
                ' Every failure comes here, including the thread abort raised by stopSimulation.
                _SimulationRunning = False
                ' ThreadAbortException is raised again at the end of this Catch, so after an abort
                ' simulate does not go on to simulationfinished.
                If TypeOf ex Is Threading.ThreadAbortException Then
                    UpdateStatus("Simulation Is aborted", 0)
                Else
                    UpdateStatus("Simulation failed! Error:  " & ex.Message, 5)
                End If

                ' After other errors the method returns normally, and simulate then compares the
                ' state with Stopped before calling simulationfinished.
                mSimuState = 0
                notifyLocalizedSimulationStateListeners()
            Finally
                ' Progress shows as complete on every exit, including Exit Sub and errors.
                ShowProgress(1)
            End Try
        End Sub


        'Don't remove this procedure we use it to call back parameters and other previous implementation
        Private Sub UpdateData(ByRef count As Integer, ByRef Prev_time() As Long, ByRef Prev_Num_of_Corroded_Grain() As Long,
                                        ByRef Prev_depth() As Integer, ByRef Length As Integer, ByRef i As Integer,
                                        ByRef Num_Corroded_Grain As Long, ByRef Circle_Time As Long, ByRef Size As Integer,
                                        ByRef Initial_Corr_rate As Double, ByRef PR() As Double, ByRef CR() As Double,
                                        ByRef ymax As Double, ByRef time As Double, ByRef j As Long, ByRef Curve_Cosmetic_Factor As Integer,
                                        ByRef SimulationTime As Double)
            ' Windowed rate sampling: every Length steps the Size-entry history shifts, index 1
            ' takes the step, the dissolved count and ymax, and CR and PR come from the change
            ' between the oldest entry (index Size) and the newest. Both changes and the time gap
            ' are negative together; with Prev_time(Size) 6000, i 10000 and counts 40 and 60, CR =
            ' (40 - 60) x 600 / (6000 - 10000) = 3.
            Dim i_j1, i_j2, m_j1, m_j2 As Long
            Dim Corr_Grains As Long
            Dim SimulationX_Y(4) As Long
            Dim CorrosionFactor As Integer = 4
            Dim Initial_Width As Integer = 10
            Dim Corr_Values As Integer = 1


            If i Mod Length = 0 Then
                count = Size
                Do While count > 1
                    Prev_time(count) = Prev_time(count - 1)
                    Prev_Num_of_Corroded_Grain(count) = Prev_Num_of_Corroded_Grain(count - 1)
                    Prev_depth(count) = Prev_depth(count - 1)
                    count = count - 1
                Loop
                Prev_time(1) = i
                Prev_Num_of_Corroded_Grain(1) = Num_Corroded_Grain
                Prev_depth(1) = ymax
                CR(i / Length) = ((Prev_Num_of_Corroded_Grain(Size) - Prev_Num_of_Corroded_Grain(1)) * 600) / (Prev_time(Size) - Prev_time(1))
                PR(i / Length) = ((Prev_depth(Size) - Prev_depth(1)) * 300000) / (Prev_time(Size) - Prev_time(1))
                ' Calculation of simulation value time to display on graph
                time = (i - 1) / (Circle_Time * (2 ^ j))
                ' Early samples (before Curve_Cosmetic_Factor) below Initial_Corr_rate are raised
                ' to it.
                If i / Length > Curve_Cosmetic_Factor Or CR(i / Length) > Initial_Corr_rate And i / Length < Curve_Cosmetic_Factor Then
                Else
                    If CR(i / Length) < Initial_Corr_rate And i / Length < Curve_Cosmetic_Factor Then CR(i / Length) = Initial_Corr_rate
                End If
                ' PR is kept only when strictly between 1 and 300; any other value, including zero
                ' or negative, is replaced by Initial_Corr_rate.
                If PR(i / Length) > 1 And PR(i / Length) < 300 Then
                Else
                    PR(i / Length) = Initial_Corr_rate
                End If
            End If

            ' Plot updates happen at multiples of 1000 steps and read slot i / Length, which is
            ' rounded when Length does not divide i.
            If i Mod 1000 = 0 Then
                notifyToUpdatePlot(CR(i / Length), PR(i / Length), time * SimulationTime, ymax)
            End If


        End Sub
        ''' <summary>
        ''' Adds one exposed face to an intact cell, listing it at n + 1 when it gains its first
        ''' face; dissolved cells are ignored. IsListed covers cells that kept their entry while
        ''' sides fell to 0 through scale covering.
        ''' </summary>
        Private Sub AddUpdateCell(ByVal x As Integer, ByVal y As Integer)
            If iron(x, y) > 0 Then
                If sides(x, y) = 0 AndAlso Not IsListed(x, y) Then
                    n += 1
                    exx(n) = x
                    exy(n) = y
                End If
                sides(x, y) += 1
            End If
        End Sub
        ''' <summary>
        ''' Linear search over the live entries, so its cost grows with n.
        ''' </summary>
        Private Function IsListed(ByVal x As Integer, ByVal y As Integer) As Boolean
            Dim k As Long
            For k = 1 To n
                If exx(k) = x And exy(k) = y Then Return True
            Next
            Return False
        End Function
        ''' <summary>
        ''' Removes entry m by shifting later entries down, which keeps list order, and paints the
        ''' given position as solution; m must lie in 1..n.
        ''' </summary>
        Private Sub RemoveCell(ByVal m As Long, ByVal x As Integer, ByVal y As Integer)
            Dim k As Long
            For k = m To n - 1
                exx(k) = exx(k + 1)
                exy(k) = exy(k + 1)
            Next
            n -= 1
            notifyAnimationToDraw(Colors.Aqua, New XRectangle2D(x, y, 1, 1))
        End Sub
#End Region
#Region "Update Status"
        ''' <summary>
        ''' Progress is reported as a fraction of 1.
        ''' </summary>
        Private Sub ShowProgress(ByVal value As Double)
            notifySimuProgressListenerToUpdate(value, 1)
        End Sub
        ''' <summary>
        ''' Logs the message and shows it; timeout is passed through to the status listeners.
        ''' </summary>
        Private Sub UpdateStatus(ByVal msg As String, Optional ByVal timeout As Integer = 0)
            Trace.WriteLine(msg)
            notifySimuStatusListenerToShow(msg, timeout)
        End Sub
#End Region
#Region "OnModelStateChange"
        ''' <summary>
        ''' Acts only when the corrosion-type model finishes: it pulls scaling tendency and
        ''' corrosion rate from the result model as inputs for the next run and clears old output;
        ''' other states do nothing.
        ''' </summary>
        Public Sub onSimulationStateChange() Implements SimulationStateListener.onSimulationStateChange
            Dim CosimObj As CorrosionModel = getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_MODEL)
            Dim ID As Double
            ID = 5

            Select Case CosimObj.SimulationState

                Case CorrosionModel.SIMULATION_STATE.Finished
                    ' Stored through the ScalingTendency property and read back on the next line,
                    ' so the parameter ends up holding the transformed value.
                    ScalingTendency = CType(DataController.getCorrosionCase.getModel(NameList.MODEL_TYPE_CORROSION_RESULT), SinglePointModelResult).getScalingTendency(ID)
                    ' Maps the raw value to 0.033 x value^0.6, capped at 1; a raw 100 gives about
                    ' 0.52, and the cap is reached above roughly 295.
                    ScalingTendency = 0.033 * ScalingTendency ^ 0.6
                    If ScalingTendency > 1 Then
                        Trace.WriteLine("Scaling tendency is greater than 1.", TraceEventType.Warning.ToString)
                        ScalingTendency = 1
                        Trace.WriteLine("Scaling tendency set to 1.", TraceEventType.Information.ToString)

                    End If

                    ' Corrosion Rate
                    CorrodedSpeed = CType(DataController.getCorrosionCase.getModel(NameList.MODEL_TYPE_CORROSION_RESULT), SinglePointModelResult).getCorrosionRate(ID)
                    ' The parameter is later overwritten by each plotted rate in
                    ' notifyToUpdatePlot.
                    Me.getParameter(NameList.CORROSION_RATE).setValue(CorrodedSpeed, True, True, False, False)
                    ' Delete the previous graph
                    clearData()
                Case CorrosionModel.SIMULATION_STATE.ready
                Case CorrosionModel.SIMULATION_STATE.paused
                Case CorrosionModel.SIMULATION_STATE.running
                Case CorrosionModel.SIMULATION_STATE.unknown
            End Select
        End Sub
#End Region
#Region "Overrided methods"
        ''' <summary>
        ''' mState 1 marks the corrosion-type model as finished; isCorrosionPossible requires it.
        ''' </summary>
        Public Overrides Sub identifyState()
            Dim state As CorrosionModel.SIMULATION_STATE = CType(getCorrosionCase().getModel(NameList.MODEL_TYPE_CORROSION_MODEL), CorrosionModel).SimulationState
            If state = CorrosionModel.SIMULATION_STATE.Finished Then
                mState = 1
            Else
                mState = 0
            End If
        End Sub
        ''' <summary>
        ''' Refuses when the chemistry model has any H2S gas content, otherwise requires mState 1
        ''' from identifyState; each refusal is written to the trace log.
        ''' </summary>
        Public Overrides Function isCorrosionPossible(Optional ByVal showError As Boolean = True) As Boolean
            If mCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue > 0 Then
                Trace.WriteLine("Unable to run simulation because H2S gas content is greater than zero. Localized corrosion simulation is not possible when H2S is present!", TraceEventType.Error.ToString)
                Return False
            Else
                If mState = 1 Then
                    Return True
                Else
                    Trace.WriteLine("Unable to run localized corrosion simulation. Simulation is locked. Run uniform simulation again to unlock localized corrosion simulation", TraceEventType.Information.ToString)
                    Return False
                End If
            End If
        End Function
        ''' <summary>
        ''' Resets the largest pitting ratio, empties the verdict text, then clears chart and
        ''' animation.
        ''' </summary>
        Public Overrides Sub clearData()
            _MaxPittingRatio = 0
            Me.getParameter(NameList.PITTING_CONDITION).setValue("", True, True, False, False)
            notifyToClearChart()
            notifyToRefreshAnimation()
        End Sub
        ''' <summary>
        ''' Returns True with no checks.
        ''' </summary>
        Public Overrides Function isReadyForSimulation(Optional ByVal showMessage As Boolean = True) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Thread entry point started by startSimulation.
        ''' </summary>
        Public Overrides Sub simulate()
            Trace.WriteLine(DisplayName & " is running ...", TraceEventType.Information.ToString)
            mSimuState = CorrosionModel.SIMULATION_STATE.running
            notifyLocalizedSimulationStateListeners()
            ' The language setting picks a culture whose list separator is stored on
            ' CorrosionModel, where it is shared.
            Dim l As Integer = CInt(DataController.getSettingValueByName(NameList.LANGUAGE))
            Dim m As String = NameList.LANGUAGE_OPTIONS(l)
            Dim locInfo As New Globalization.CultureInfo(m)
            CorrosionModel.listSeparator = locInfo.TextInfo.ListSeparator
            ' Runs the simulation once for each registered LocalizedCorrosionListener, each run
            ' starting afresh; with none registered nothing runs, yet simulationfinished is still
            ' reached.
            For Each temp As IListener In mModelListener
                If TypeOf temp Is LocalizedCorrosionListener Then
                    Call SimulateMulticorpV3Model()
                End If
            Next
            ' A Stopped state skips the verdict and the Finished notice.
            If mSimuState = CorrosionModel.SIMULATION_STATE.Stopped Then Exit Sub
            simulationfinished()
            Trace.WriteLine(DisplayName & " completed successfully.", TraceEventType.Information.ToString)
        End Sub
        ''' <summary>
        ''' Clears output and returns False, the default value of result.
        ''' </summary>
        Public Overrides Function prepareSimulation() As Boolean
            Dim result As Boolean
            clearData()
            Return result
        End Function
        ''' <summary>
        ''' The caller's thread only clears output and starts thdRunSimu; the simulation itself runs
        ''' on that thread.
        ''' </summary>
        Public Overrides Sub startSimulation()
            Try
                clearData()
                Trace.WriteLine("Localized Corrosion Simulation is started.", TraceEventType.Start.ToString)
                ' thdRunSimu is replaced on each start; stopSimulation aborts whichever thread it
                ' holds.
                thdRunSimu = New Thread(AddressOf simulate)

                thdRunSimu.Start()
            Catch ex As Exception
                mSimuState = CorrosionModel.SIMULATION_STATE.unknown
                notifyLocalizedSimulationStateListeners()
                Trace.WriteLine("Error occurs when starting simulation because of " + ex.Message + vbCrLf + ex.Source, TraceEventType.Information.ToString)
                Trace.WriteLine(ex.StackTrace)
            End Try
        End Sub
        ''' <summary>
        ''' Resuming only changes the state; the pause loop notices within about a second.
        ''' </summary>
        Public Overrides Sub continueSimulation()
            mSimuState = CorrosionModel.SIMULATION_STATE.running
            notifyLocalizedSimulationStateListeners()
        End Sub
        ''' <summary>
        ''' The simulation thread sees this at its next step and sleeps until the state changes.
        ''' </summary>
        Public Overrides Sub pauseSimulation()
            mSimuState = CorrosionModel.SIMULATION_STATE.paused
            notifyLocalizedSimulationStateListeners()
        End Sub
        ''' <summary>
        ''' Aborting raises ThreadAbortException in the simulation thread; the verdict is then set
        ''' from the samples so far, as in simulationfinished, but the state becomes unknown rather
        ''' than Finished.
        ''' </summary>
        Public Overrides Sub stopSimulation()
            Trace.WriteLine("Simulation is aborted.", TraceEventType.Warning.ToString)
            thdRunSimu.Abort()
            mSimuState = CorrosionModel.SIMULATION_STATE.unknown
            notifyLocalizedSimulationStateListeners()
            ' Verdict from the largest pitting ratio: below 3 no pitting, 3 to 5 possible, above 5
            ' probable.
            If _MaxPittingRatio < 3 Then

                Me.getParameter(NameList.PITTING_CONDITION).setValue("No Pitting Expected", True, True, False, False)               'No Pitting

            ElseIf 3 <= _MaxPittingRatio And _MaxPittingRatio <= 5 Then

                Me.getParameter(NameList.PITTING_CONDITION).setValue("Pitting Possible", True, True, False, False)           'Pitting Possibile

            ElseIf _MaxPittingRatio > 5 Then

                Me.getParameter(NameList.PITTING_CONDITION).setValue("Pitting Probable", True, True, False, False)                'Pitting Probable

            End If
            ' A deepest row below 20 overrides the ratio verdict; a ratio of 4 with YMax 15 ends
            ' as the shallow no-pitting text.
            If YMax < 20 Then

                Me.getParameter(NameList.PITTING_CONDITION).setValue("No Pitting (< 10µm)", True, True, False, False)              'No Pitting < 10 microns
            End If
        End Sub
        ''' <summary>
        ''' Same verdict as stopSimulation, then marks the run Finished and tells the state
        ''' listeners.
        ''' </summary>
        Public Overrides Sub simulationfinished()
            If _MaxPittingRatio < 3 Then

                Me.getParameter(NameList.PITTING_CONDITION).setValue("No Pitting Expected", True, True, False, False)               'No Pitting

            ElseIf 3 <= _MaxPittingRatio And _MaxPittingRatio <= 5 Then

                Me.getParameter(NameList.PITTING_CONDITION).setValue("Pitting Possible", True, True, False, False)           'Pitting Possibile

            ElseIf _MaxPittingRatio > 5 Then

                Me.getParameter(NameList.PITTING_CONDITION).setValue("Pitting Probable", True, True, False, False)                'Pitting Probable

            End If
            If YMax < 20 Then

                Me.getParameter(NameList.PITTING_CONDITION).setValue("No Pitting (< 10µm)", True, True, False, False)              'No Pitting < 10 microns
            End If
            mSimuState = CorrosionModel.SIMULATION_STATE.Finished
            notifyLocalizedSimulationStateListeners()
        End Sub
#End Region
#Region "Notification to Listeners"
        ''' <summary>
        ''' Notifies every state listener; does nothing when no listener list exists.
        ''' </summary>
        Private Sub notifyLocalizedSimulationStateListeners()
            If mModelListener Is Nothing Then
                Exit Sub
            End If
            For Each lst As IListener In mModelListener
                If TypeOf lst Is LocalizedSimulationStateListener Then
                    CType(lst, LocalizedSimulationStateListener).onLocalizedSimulationStateChange()
                End If
            Next
        End Sub
        ''' <summary>
        ''' Passes progress to every progress listener.
        ''' </summary>
        Public Sub notifyLocalizedSimuProgressListenerToUpdate(ByVal current As Double, ByVal max As Double)
            For Each lst As IListener In mModelListener
                If TypeOf lst Is SimulationProgressListener Then
                    CType(lst, SimulationProgressListener).updateOnProgressChange(current, max)
                End If
            Next
        End Sub
#Region "NotifyGraph"
        ''' <summary>
        ''' Stores the plotted rate as the corrosion rate parameter, then handles the pitting ratio
        ''' pr / cr. While t is below 48 a ratio above 2.95 is dropped; otherwise it is stored,
        ''' folded into the running maximum and sent to plotting listeners. For example t 30 with
        ''' ratio 4 is dropped, while t 30 with ratio 2 or t 60 with ratio 4 is kept.
        ''' </summary>
        Private Sub notifyToUpdatePlot(ByVal cr As Double, ByVal pr As Double, ByVal t As Double, ByVal ymax As Double)
            getParameter(NameList.CORROSION_RATE).setValue(cr, True, True, False, False)
            Dim ratio As Double
            ratio = pr / cr
            If t < 48 And ratio > 3 - 0.05 Then
            Else
                Me.getParameter(NameList.PITTING_RATIO).setValue(ratio, True, True, False, False)
                _MaxPittingRatio = Math.Max(_MaxPittingRatio, ratio)
                Me.getParameter(NameList.MAX_PITTING_RATIO).setValue(MaxPittingRatio, True, True, False, False)
                For Each lst As IListener In mModelListener
                    If TypeOf lst Is LocalizedCorrosionListener Then
                        CType(lst, LocalizedCorrosionListener).UpdatePlot(ratio, t)
                    End If
                Next
            End If
        End Sub
#End Region
#Region "Notify Animation"
        Private Sub notifyAnimationToDrawString(ByVal s As String, ByVal p As Point2D)
            For Each lst As IListener In mModelListener
                If TypeOf lst Is LocalizedCorrosionListener Then
                    CType(lst, LocalizedCorrosionListener).DrawString(s, p, Nothing, 0)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Colours are passed to listeners as ARGB integers.
        ''' </summary>
        Private Sub notifyAnimationToDraw(ByVal brushColor As System.Drawing.Color, ByVal r As XRectangle2D)
            For Each lst As IListener In mModelListener
                If TypeOf lst Is LocalizedCorrosionListener Then
                    CType(lst, LocalizedCorrosionListener).Draw(brushColor.ToArgb, r)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Asks listeners to redraw; returns early when no listener list exists.
        ''' </summary>
        Private Sub notifyToRefreshAnimation()
            If mModelListener Is Nothing Then
                Exit Sub
            End If
            For Each lst As IListener In mModelListener
                If TypeOf lst Is LocalizedCorrosionListener Then
                    CType(lst, LocalizedCorrosionListener).RefreshAnimation()
                End If
            Next
        End Sub
        Private Sub notifyToClearChart()
            If mModelListener Is Nothing Then
                Exit Sub
            End If
            For Each lst As IListener In mModelListener
                If TypeOf lst Is LocalizedCorrosionListener Then
                    CType(lst, LocalizedCorrosionListener).clearChart()
                End If
            Next
        End Sub

#End Region

#End Region
#Region "Others"
        Public Overrides Function getDescId() As String
            Return NameList.SIMULATION_LOCALIZEDCORROSION_DESC
        End Function
        ''' <summary>
        ''' Builds a fresh model through the parameterless constructor, with no case; parent is not
        ''' read.
        ''' </summary>
        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            Dim cmObj As LocalizedCorrosionModel = New LocalizedCorrosionModel
            Return cmObj
        End Function
        Public Overrides Function makeOptionState() As AbstractModel.ModelState
            Dim stateObj As AbstractModel.ModelState

            Return stateObj
        End Function
        Public Overrides Sub makeOutputOptionList()
        End Sub
        Public Overrides Function makeParameterState() As AbstractModel.ModelState
            Dim stateObj As AbstractModel.ModelState

            Return stateObj
        End Function
        ''' <summary>
        ''' This model shows none of the create-case, output or parameter-selection buttons.
        ''' </summary>
        Public Overrides Function useCreateCaseButton() As Boolean
            Return False
        End Function
        Public Overrides Function useOutputButton() As Boolean
            Return False
        End Function
        Public Overrides Function useSelectParamButton() As Boolean
            Return False
        End Function
        ''' <summary>
        ''' Returns False in every case.
        ''' </summary>
        Public Overrides Function wasSimulationSuccess() As Boolean
            Return False
        End Function
#End Region
    End Class
End Namespace
