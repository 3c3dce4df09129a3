Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util

Namespace linetopography
''' <summary>
''' Discretizes a well into a series of DiscretizationPoints
''' </summary>
Public Class DiscretizationPoint
    ''' <summary>
    ''' The casing and tubing lists are shared by reference with the caller, not copied.
    ''' </summary>
    Private _casings As List(Of Casing)
    Private _tubings As List(Of Tubing)
    Private _bounds As List(Of Double)
    Private _flowConfig As Well.FlowConfiguration

    ''' <summary>
    ''' Creates a discretization point
    ''' </summary>
    ''' <param name="depth">Depth of discretization point in well [meters]</param>
    ''' <param name="casings">List of well casing dimensions [meters]</param>
    ''' <param name="tubings">List of well tubing dimensions [meters]</param>
    ''' <param name="producingThrough">Describes if fluid is produced through the tubing or annulus</param>
    Friend Sub New(depth As Double, casings As List(Of Casing), tubings As List(Of Tubing), Optional producingThrough As Well.FlowConfiguration = Well.FlowConfiguration.Tubing)
        Me.Depth = depth
        _casings = casings
        _tubings = tubings

        ' Every distinct tubular start and end depth, plus 0 for the wellhead, sorted ascending.
        ' Duplicates are dropped by exact Double equality.
        Dim stmp As New List(Of Double)
        stmp.Add(0)
        For Each c In _casings
            Dim sdep = c.StartDepth
            If Not stmp.Contains(sdep) Then stmp.Add(sdep)
            Dim edep = c.EndDepth
            If Not stmp.Contains(edep) Then stmp.Add(edep)
        Next

        For Each c In _tubings
            Dim sdep = c.StartDepth
            If Not stmp.Contains(sdep) Then stmp.Add(sdep)
            Dim edep = c.EndDepth
            If Not stmp.Contains(edep) Then stmp.Add(edep)
        Next

        stmp.Sort()
        _bounds = stmp
        _flowConfig = producingThrough

    End Sub

    ''' <summary>
    ''' Depth of the point below the wellhead in meters
    ''' </summary>
    ''' <value>Depth below wellhead (meters)</value>
    ''' <returns>Depth below wellhead (meters)</returns>
    Public Property Depth As Double
    Public ReadOnly Property DepthView As Double
        Get
            Return units.UnitSystem.SelectedUnitSystem.Length.convertFrom(Depth, units.Unit.METER)
        End Get
    End Property

    Public Property PrevPoint As DiscretizationPoint
    Public Property NextPoint As DiscretizationPoint

    'Where the control volume starts
    Private _manualLower As Boolean = False
    ''' <summary>
    ''' When not forced, the lower boundary is the previous point's upper boundary, so neighbouring
    ''' control volumes meet without gaps.
    ''' </summary>
    Private _lowerBoundary As Double = Double.NaN 'An arbitrary lower boundary may be forced
    Public ReadOnly Property LowerBoundary As Double
        Get
            If _manualLower Then
                Return _lowerBoundary
            Else
                If Not PrevPoint Is Nothing Then
                    Return PrevPoint.UpperBoundary
                Else
                    ' First point: the volume starts at its own depth.
                    Return Me.Depth
                End If
            End If
        End Get
    End Property

    'Where the control volume ends
    Public Property UpperBoundary As Double = Double.NaN
    ''' <summary>
    ''' UpperBoundary stays NaN until calculateUpperBoundary or setHardUpperBoundary runs.
    ''' Comparisons with NaN are false, so boundary lookups match nothing before then.
    ''' </summary>
    Private _manualUpper As Boolean = False
    ''' <summary>
    ''' Sets lower boundary manually (used for one dimensional heat transfer)
    ''' </summary>
    Public Sub setHardLowerBoundary(depth As Double)
        _lowerBoundary = depth
        _manualLower = True
    End Sub
    Public Sub setHardUpperBoundary(depth As Double)
        Me.UpperBoundary = depth
        _manualUpper = True
    End Sub

    Private _hasBoundError As Boolean = False

    Public ReadOnly Property HasBoundaryError As Boolean
        Get
            Return _hasBoundError
        End Get
    End Property

    ''' <summary>
    ''' Links must be set first. LowerBoundary reads PrevPoint.UpperBoundary, so calculate from the
    ''' wellhead down. Otherwise a NaN lower boundary makes the error check pass silently.
    ''' </summary>
    Public Sub calculateUpperBoundary()
        If Not NextPoint Is Nothing And Not _manualUpper Then
            Dim npd As Double = NextPoint.Depth
            Dim dif As Double = npd - Depth
            ' Midpoint to the next point: depths 100 and 150 give 125.
            UpperBoundary = Depth + dif / 2
        Else
            ' Last point: the volume ends at its own depth.
            If Not _manualUpper Then UpperBoundary = Depth
        End If

        For Each d As Double In _bounds
            ' Flags a tubular change strictly inside the volume. Ceiling and Floor trim to whole
            ' meters: for 100.4 to 125.6, only bounds above 101 and below 125 count. The flag is
            ' never reset.
            If (d > Math.Ceiling(LowerBoundary) And d < Math.Floor(UpperBoundary)) Then
                _hasBoundError = True
            End If
        Next
    End Sub

    Public ReadOnly Property Tubing As Tubing
        Get
            Return getTubingAtDepth(Depth)
        End Get
    End Property
    Public ReadOnly Property Casing As Casing
        Get
            Return getCasingAtDepth(Depth)
        End Get
    End Property

    'Gets the casing at a measured depth
    Private Function getCasingAtDepth(md As Double) As Casing

        ' Ends are inclusive, so at a joint depth two casings match.
        Dim coll As List(Of Casing) = (From c In _casings Where c.StartDepth <= md And c.EndDepth >= md).ToList

        If coll.Count = 1 Then
            Return coll(0)
        Else
            ' When none or several casings cover the depth, the casing at whichever boundary lies
            ' farther from the point is taken. A tie goes to LowerBoundary. Nothing if no casing
            ' covers that boundary.
            Dim distlower As Double = Me.Depth - Me.LowerBoundary
            Dim distupper As Double = Me.UpperBoundary - Me.Depth

            If distupper > distlower Then
                Return (From casing In _casings Where casing.StartDepth <= Me.UpperBoundary And casing.EndDepth >= Me.UpperBoundary).FirstOrDefault
            Else
                Return (From casing In _casings Where casing.StartDepth <= Me.LowerBoundary And casing.EndDepth >= Me.LowerBoundary).FirstOrDefault
            End If
        End If

    End Function

    'Gets the tubing at a measured depth
    Public Function getTubingAtDepth(md As Double) As Tubing
        ' First match in list order. At a joint the earlier listed tubing wins. Nothing when
        ' uncovered.
        Return (From tubing In _tubings Where tubing.StartDepth <= md And tubing.EndDepth >= md).FirstOrDefault
    End Function

    ''' <summary>
    ''' Provides inner and outer radii at specific depth [meters]
    ''' </summary>
    ''' <returns>Item1 (Outer Radius), Item2 (Inner Radius)</returns>
    Public Function getPointRadii() As Tuple(Of Double, Double)
        Dim tub As Tubing = getTubingAtDepth(Depth)
        Dim cas As Casing = getCasingAtDepth(Me.Depth)

        'Calculates radii
        Dim diaInside, diaOutside As Double
        ' Values are radii in meters. Item1 is 0 for full-pipe flow and the tubing OD radius in
        ' the annulus. Item2 is the enclosing ID radius. A 0.1 m ID tubing gives (0, 0.05).
        If _flowConfig = Well.FlowConfiguration.Tubing Then
            'Producing in tubing

            If Not tub Is Nothing Then
                'Is tubing in landing
                diaOutside = 0
                diaInside = tub.ID / 2
            ElseIf Not cas Is Nothing Then
                'Is casing in landing
                diaOutside = 0
                diaInside = cas.ID / 2
            Else
                'Is unconfined
                Dim dep = units.UnitSystem.SelectedUnitSystem.Length.convertFrom(Me.Depth, units.Unit.METER)
                ' Unlike calcPointGeometry, a point with no tubular throws here. The depth is
                ' reported in the selected units.
                Throw New Exception(String.Format("No tubular at point at depth {0} {1}", dep, units.UnitSystem.SelectedUnitSystem.Length.getName))
            End If

        ElseIf _flowConfig = Well.FlowConfiguration.Annulus Then
            'Producing through annular space

            If Not tub Is Nothing And Not cas Is Nothing Then
                'Exists in casing annular space
                diaOutside = tub.OD / 2
                diaInside = cas.ID / 2

            ElseIf Not cas Is Nothing Then
                'Is casing in landing
                diaOutside = 0
                ' A tubing without casing does not count as annulus and reaches the throw below.
                diaInside = cas.ID / 2
            Else
                'Is unconfined
                Dim dep = units.UnitSystem.SelectedUnitSystem.Length.convertFrom(Me.Depth, units.Unit.METER)
                Throw New Exception(String.Format("No tubular at point at depth {0} {1}", dep, units.UnitSystem.SelectedUnitSystem.Length.getName))
            End If
        Else
            Throw New NotImplementedException()
        End If

        Return New Tuple(Of Double, Double)(diaOutside, diaInside)
    End Function

    ''' <summary>
    ''' Returns a dictionary of key: property name, value: property value pairs
    ''' </summary>
    ''' <returns>
    ''' Names: DH (Hydraulic Diameter)[m]
    ''' Wp (Wetted Permieter)[m]
    ''' Cs (Area of flow)[m2]
    ''' PointValidity[boolean]</returns>
    Public Function calcPointGeometry() As Dictionary(Of String, Double)
        Dim tub As Tubing = getTubingAtDepth(Depth)
        Dim cas As Casing = getCasingAtDepth(Me.Depth)

        Dim g As New Dictionary(Of String, Double)

        'Calculates inscribed diameter
        Dim DH, Wp, Cs As Double 'In meters
        ' Stays -1 for a confined point and becomes 0 with no tubular, so callers get zero
        ' geometry instead of an exception.
        Dim checkpoint As Double = -1 'Checks that annular radius/area did not become negative

        If _flowConfig = Well.FlowConfiguration.Tubing Then
            'Producing in tubing

            If Not tub Is Nothing Then
                'Is tubing in landing
                DH = tub.ID
                Wp = Math.PI * tub.ID
                ' An ID of 0.1 m gives DH 0.1, Wp ≈ 0.314 m and Cs ≈ 0.00785 m².
                Cs = Math.PI / 4 * (tub.ID ^ 2)
            ElseIf Not cas Is Nothing Then
                'Is casing in landing
                DH = cas.ID
                Wp = Math.PI * cas.ID
                Cs = Math.PI / 4 * (cas.ID ^ 2)
            Else
                'Is unconfined
                DH = 0
                Wp = 0
                Cs = 0
                checkpoint = 0
            End If

        ElseIf _flowConfig = Well.FlowConfiguration.Annulus Then
            'Producing through annular space

            If Not tub Is Nothing And Not cas Is Nothing Then
                'Exists in casing annular space
                DH = cas.ID - tub.OD
                ' Both walls are wetted. DH = 4·Cs/Wp reduces to casing ID minus tubing OD: 0.15
                ' and 0.1 give DH 0.05, Wp ≈ 0.785, Cs ≈ 0.00982.
                Wp = Math.PI * tub.OD + Math.PI * cas.ID
                Cs = Math.PI / 4 * ((cas.ID ^ 2) - (tub.OD ^ 2))
            ElseIf Not cas Is Nothing Then
                'Is casing in landing
                DH = cas.ID
                Wp = Math.PI * cas.ID
                Cs = Math.PI / 4 * (cas.ID ^ 2)
            Else
                'Is unconfined
                DH = 0
                Wp = 0
                Cs = 0
                checkpoint = 0
            End If
        Else
            Throw New NotImplementedException()
        End If

        g.Add(NameList.HYDRAULIC_DIAMETER, DH)
        g.Add(NameList.WETTED_PERIMETER, Wp)
        g.Add(NameList.CROSS_SECTIONAL_AREA, Cs)
        g.Add(NameList.POINT_VALIDITY, checkpoint)

        Return g
    End Function

    Friend ReadOnly Property IsWellheadPoint As Boolean
        Get
            ' Tolerance of 1e-6 m avoids an exact Double comparison with 0.
            Return Math.Abs(Me.Depth) < 0.000001
        End Get
    End Property
End Class
End Namespace
