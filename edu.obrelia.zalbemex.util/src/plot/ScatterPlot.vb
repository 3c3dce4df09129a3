' Collects several Series into one plot and serves it to a drawing canvas through Drawable2D.
' makeDrawSets must run before drawing. It fixes one bounding box and hands that same object to
' every series; the box is computed from the extremes of all series unless one was already set.
' getDrawList then gathers the shapes of each series, first repainting them from a fixed palette
' when isRandomColor is on, and giveSelectables exposes the points for picking. The remaining
' members export values and CSV text, or switch the style of all series at once.
Imports System
Imports System.Diagnostics
Imports System.Drawing

Namespace plot
   Public Class ScatterPlot
      Implements Drawable2D
      ''' <summary>
      ''' List order decides palette colours and CSV order. Entries can still be Nothing when they
      ''' arrive through the constructor array or through the list returned by SeriesGroups, which
      ''' is why the box and clear loops test each one.
      ''' </summary>
      Private mSeriesGroup As List(Of Series)
      'default x and y axis limits.
      Private mBoundingBox As XRectangle2D
      'mHardBoundingBox does not change automatically when the user change axis limis.
      Private mHardBoundingBox As XRectangle2D = Nothing
      ''' <summary>
      ''' When True, each getDrawList call reassigns line and fill colours, overwriting colours set
      ''' on the series directly.
      ''' </summary>
      Private mIsRandomColor As Boolean = True
      ''' <summary>
      ''' Eleven colours; getColor wraps the series index, so the twelfth series reuses the first
      ''' colour.
      ''' </summary>
      Private myColors() As Color = {Colors.Red, Colors.Lime, Colors.Purple, Colors.Coral, Colors.Gold, Colors.Salmon, Colors.SkyBlue, Colors.HotPink, Colors.Cyan, Colors.ForestGreen, Colors.Gray}
      Private mTitle As String
      Private mGraphFont As FontFamily = FontFamily.GenericSansSerif

      ''' <summary>
      ''' Nothing gives an empty plot; otherwise the array's series are added in order.
      ''' </summary>
      Public Sub New(ByVal seriesGroup As Series())
         mSeriesGroup = New List(Of Series)
         If seriesGroup IsNot Nothing Then
            Me.mSeriesGroup.AddRange(seriesGroup)
         End If
      End Sub

      Public Sub New(ByVal seriesGroup As Series(), ByVal xAxisName As String, ByVal yAxisName As String)
         Me.New(seriesGroup)
         Me.XAxisName = xAxisName
         Me.YAxisName = yAxisName
      End Sub

      Public Sub New(ByVal seriesGroup As Series(), ByVal xAxisName As String, ByVal yAxisName As String, ByVal hardBounding As XRectangle2D)
         Me.New(seriesGroup, xAxisName, yAxisName)
         Me.mHardBoundingBox = hardBounding
      End Sub
      Public Property isRandomColor() As Boolean
         Get
            Return mIsRandomColor
         End Get
         Set(ByVal value As Boolean)
            mIsRandomColor = value
         End Set
      End Property
      Public Property Title As String Implements Drawable2D.title
         Get
            Return mTitle
         End Get
         Set(ByVal value As String)
            mTitle = value
         End Set
      End Property
      Public ReadOnly Property SeriesGroups() As List(Of Series)
         Get
            Return mSeriesGroup
         End Get
      End Property

      Public Function getXValues() As ArrayList
         Dim xValues As New ArrayList
         Dim i As Integer
         For i = 0 To mSeriesGroup.Count - 1
            xValues.AddRange(mSeriesGroup(i).getXValues)
         Next i
         Return xValues
      End Function

      Public Function getYValues() As ArrayList
         Dim yValues As New ArrayList
         Dim i As Integer
         For i = 0 To mSeriesGroup.Count - 1
            yValues.AddRange(mSeriesGroup(i).getYValues)
         Next i
         Return yValues
      End Function

      'Method to create a strin with all the data content of a scatter
      'to save into a file
      Public Function generateCSVContent() As String
         ' Each series yields a block made of its name, a header of the two axis names and its
         ' data rows, followed by an empty line; two series give two such blocks one after
         ' another.
         Dim allContent As String = ""
         For Each theSeries As Series In Me.mSeriesGroup
            allContent += theSeries.Name + vbLf
            allContent += String.Format("{0},{1}" + vbLf, XAxisName, Me.YAxisName)
            allContent += theSeries.generateCSVContent() + vbLf
         Next
         Return allContent
      End Function

      Public Sub addSeriesGroup(ByVal s As Series)
         If s IsNot Nothing Then
            mSeriesGroup.Add(s)
         End If
      End Sub

      Public Sub setHardBoundingBox(ByVal r As XRectangle2D)
         mHardBoundingBox = r
      End Sub

      Public Sub setBoundingBox(ByVal r As XRectangle2D)
         mBoundingBox = r
      End Sub

      ''' <summary>
      ''' A non-positive width or height leaves that dimension as it was; the hard box must already
      ''' be set, because it is changed in place.
      ''' </summary>
      Public Sub changeHardBoundingSize(ByVal w As Double, ByVal h As Double)
         If w > 0 Then
            mHardBoundingBox.Width = w
         End If
         If h > 0 Then
            mHardBoundingBox.Height = h
         End If
      End Sub

      ''' <summary>
      ''' Changes the shared box object in place, so every series that received it from
      ''' createBoundingBox sees the new size; non-positive values are ignored.
      ''' </summary>
      Public Sub changeBoundingSize(ByVal w As Double, ByVal h As Double)
         If w > 0 Then
            mBoundingBox.Width = w
         End If
         If h > 0 Then
            mBoundingBox.Height = h
         End If
      End Sub

      Public Property HardBoundingBox() As XRectangle2D
         Get
            Return mHardBoundingBox
         End Get
         Set(ByVal rec As XRectangle2D)
            mHardBoundingBox = rec
         End Set
      End Property

      Public Property BoundingBox() As XRectangle2D
         Get
            Return mBoundingBox
         End Get
         Set(ByVal rec As XRectangle2D)
            mBoundingBox = rec
         End Set
      End Property

      Public Property XAxisName As String Implements Drawable2D.XAxisName
      Public Property YAxisName As String Implements Drawable2D.YAxisName

      ''' <summary>
      ''' Folds the minimum and maximum of every non-null series into one box. An empty series
      ''' reports 0 for all four extremes, so it pulls the box out to the origin: x data in 2..5
      ''' plus an empty series gives an x range of 0..5.
      ''' </summary>
      Private Sub computeBoundingBox()
         Try
            Dim xMin As Double = Double.MaxValue
            Dim xMax As Double = Double.MinValue
            Dim yMin As Double = Double.MaxValue
            Dim yMax As Double = Double.MinValue
            For Each s As Series In mSeriesGroup
               If s Is Nothing Then Continue For
               xMax = Math.Max(s.getXMaximum(), xMax)
               yMax = Math.Max(s.getYMaximum(), yMax)
               xMin = Math.Min(s.getXMinimum(), xMin)
               yMin = Math.Min(s.getYMinimum(), yMin)
            Next
            mBoundingBox = New XRectangle2D(xMin, yMin, xMax - xMin, yMax - yMin)

            Dim epsilon As Double = 0.01
            If mBoundingBox.Width < epsilon Then
               mBoundingBox.X = mBoundingBox.X - epsilon / 2.0 + mBoundingBox.Width / 2.0
               mBoundingBox.Width = epsilon
            End If
            If mBoundingBox.Height < epsilon Then
               mBoundingBox.Y = mBoundingBox.Y - epsilon / 2.0 + mBoundingBox.Height / 2.0
               mBoundingBox.Height = epsilon
            End If

         Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to calculated bounding box." _
                + vbCrLf + "Details: " + (ex.Message) _
                + vbCrLf + "StackTrace: " + (ex.StackTrace))

            ' If building the box throws, the hard box is used when present; without it
            ' mBoundingBox keeps whatever value it had before, possibly Nothing.
            If mHardBoundingBox IsNot Nothing Then
               mBoundingBox = mHardBoundingBox
               Trace.WriteLine("Setting bounding box equal to hard value.")
               Return
            End If
         End Try
      End Sub

      ''' <summary>
      ''' A box already set, by setBoundingBox or an earlier call, is kept; to recompute from
      ''' changed data, set BoundingBox to Nothing first. Every series receives the same object, not
      ''' a copy.
      ''' </summary>
      Private Sub createBoundingBox()
         If mBoundingBox Is Nothing Then
            computeBoundingBox()
         End If
         'give bounding box to every series in this scatter plot.

         For Each s As Series In mSeriesGroup
            If s IsNot Nothing Then
               s.setPlotBoundingBox(mBoundingBox)
            End If
         Next
      End Sub

      Public Sub createSeriesColors()
         Dim index As Integer = 0
         For Each s As Series In mSeriesGroup
            ' Line and fill get the same colour, chosen by position: the series at index 13 gets
            ' palette entry 2.
            s.LineColor = getColor(index)
            s.PointFillColor = getColor(index)
            index += 1
         Next
      End Sub

      Private Function getColor(ByVal index As Integer) As Color
         If index > (myColors.Length - 1) Then index = index Mod myColors.Length
         Return myColors(index)
      End Function

      ''' <summary>
      ''' A lone series lends its line colour to the axes; with none or several series, or if
      ''' reading the colour fails, the axes are black.
      ''' </summary>
      Public Function getAxisColor() As Color Implements Drawable2D.getAxisColor
         Try
            If Me.mSeriesGroup.Count = 1 Then
               Return mSeriesGroup(0).LineColor
            Else
               Return Colors.Black
            End If
         Catch ex As Exception
            Return Colors.Black
         End Try
      End Function

      Public Function getTitleOfSeries() As List(Of String)
         Dim titles As List(Of String) = New List(Of String)
         For i = 0 To mSeriesGroup.Count - 1
            titles.Add(mSeriesGroup(i).Name)
         Next
         Return titles
      End Function

      Public Function getColorOfSeries() As List(Of Color)
         Dim seriesColors As List(Of Color) = New List(Of Color)
         For i = 0 To mSeriesGroup.Count - 1
            seriesColors.Add(mSeriesGroup(i).LineColor)
         Next
         Return seriesColors
      End Function

      ''' <summary>
      ''' The two point styles draw markers, so the fill is first matched to the line colour; the
      ''' line-only styles draw no markers and leave the fill alone.
      ''' </summary>
      Public Sub setStyleToConnectedPoints()
         For Each s As Series In mSeriesGroup
            s.PointFillColor = s.LineColor
            s.setStyle(Series.SeriesStyle.Connected_Points)
         Next
      End Sub

      Public Sub setStyleToDiscretePoints()
         For Each s As Series In mSeriesGroup
            s.PointFillColor = s.LineColor
            s.setStyle(Series.SeriesStyle.Discrete_Points)
         Next
      End Sub

      Public Sub setStyleToLineOnly()
         For Each s As Series In mSeriesGroup
            s.setStyle(Series.SeriesStyle.Line_Only)
         Next
      End Sub

      Public Sub setStyleToMarginEffect()
         For Each s As Series In mSeriesGroup
            s.setStyle(Series.SeriesStyle.Margin_Effect)
         Next
      End Sub

      Public Sub clear() Implements Drawable2D.clear
         If mSeriesGroup Is Nothing Or mSeriesGroup.Count = 0 Then Return
         For Each s As Series In mSeriesGroup
            If s IsNot Nothing Then
               s.clear()
            End If
         Next
      End Sub

      ''' <summary>
      ''' The shapes of every series in data units, built anew on each call. With isRandomColor the
      ''' series take the palette colours first.
      ''' </summary>
      Public Function getDrawList() As List(Of ShapeElement) Implements Drawable2D.getDrawList
         If mIsRandomColor Then createSeriesColors()
         Dim drawList As New List(Of ShapeElement)
         For Each s As Series In mSeriesGroup
            If s IsNot Nothing Then drawList.AddRange(s.getDrawList())
         Next
         Return drawList
      End Function

      ''' <summary>
      ''' Only establishes the bounding box; the shapes themselves are built in getDrawList.
      ''' </summary>
      Public Sub makeDrawSets() Implements Drawable2D.makeDrawSets
         createBoundingBox()
      End Sub

      ''' <summary>
      ''' Every point of every series as a PointF, which the canvas picks the nearest from.
      ''' </summary>
      Public Function giveSelectables() As Collection Implements Drawable2D.giveSelectables
         Dim selectables As New Collection
         For Each s As Series In mSeriesGroup
            For Each p As Point2D In s.points
               If p IsNot Nothing Then selectables.Add(p.toPointF)
            Next
         Next
         Return selectables
      End Function

      Public Function getStringList() As LinkedList(Of String) Implements Drawable2D.getStringList
         Return New LinkedList(Of String)
      End Function

      Public Function getPosition() As PointF Implements Drawable2D.getPosition
         Return New PointF
      End Function

      Public Sub setPosition(ByVal p As PointF) Implements Drawable2D.setPosition
      End Sub

      Public Sub setGraphFont(ByVal ff As FontFamily) Implements Drawable2D.setGraphFont
         mGraphFont = ff
      End Sub

      Public Function getGraphFont() As FontFamily Implements Drawable2D.getGraphFont
         Return mGraphFont
      End Function
   End Class
End Namespace
