' Builds a flow-laid toolbar of fixed-size image buttons whose clicks call view handlers on a
' Draw2DPanel. The caller passes a bit mask made from the Shared flag values. The constructor
' stores the mask and builds the bar once: it creates every button but adds to Controls only those
' whose flag bit is set. WrappedButton supplies the flat, auto-sizing button and its tooltip.
' Because the layout is built only in the constructor, later changes to buttonOptions change what
' isButtonActive reports but do not add or remove buttons.
Imports System.Windows.Forms


Namespace plot
''' <summary>
''' Flat, auto-sizing button with a caption and an optional fixed size; it gets a tooltip only when
''' setTooltip is called.
''' </summary>
Public Class WrappedButton
    Inherits System.Windows.Forms.Button
    ''' <summary>
    ''' Holds the ToolTip from the latest setTooltip call and stays Nothing until then.
    ''' </summary>
    Private mToolTip As System.Windows.Forms.ToolTip

    Public Sub New()

    End Sub
    Public Sub New(ByVal txt As String, Optional ByVal toolTipText As String = "ToolTip")
        Me.Text = txt
        Me.FlatStyle = If(True, FlatStyle.Flat, Nothing)
        Me.AutoSize = True
        Me.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink

    End Sub

    ''' <summary>
    ''' Chains to the two-argument constructor for the caption and styling, then applies the
    ''' requested width and height.
    ''' </summary>
    Public Sub New(ByVal txt As String, ByVal w As Integer, ByVal h As Integer, Optional ByVal toolTipText As String = "ToolTip is not set.")
        Me.New(txt, "ToolTip")
        Me.Width = w
        Me.Height = h
    End Sub

    ''' <summary>
    ''' Creates a fresh ToolTip on each call, binds the text to this button and replaces the
    ''' reference kept from any earlier call.
    ''' </summary>
    Public Sub setTooltip(ByVal tt As String)
        Me.mToolTip = New ToolTip()
        Me.mToolTip.SetToolTip(Me, tt)
    End Sub
End Class 'end of class WrapperButton

Public Class GraphicToolBar
    Inherits System.Windows.Forms.FlowLayoutPanel
    ''' <summary>
    ''' Each option is a distinct power of two, so options combine with Or and are tested with And;
    ''' for example ZOOM_IN Or PAN_UP is 9.
    ''' </summary>
    Public Shared ZOOM_IN As Integer = 1
    Public Shared ZOOM_OUT As Integer = 2
    Public Shared ZOOM_ALL As Integer = 4
    Public Shared PAN_UP As Integer = 8
    Public Shared PAN_DOWN As Integer = 16
    Public Shared PAN_LEFT As Integer = 32
    Public Shared PAN_RIGHT As Integer = 64
    Public Shared ROTATE_CW As Integer = 128
    Public Shared ROTATE_CCW As Integer = 256
    Public Shared FIT_X_AXIS As Integer = 512
    Public Shared FIT_Y_AXIS As Integer = 1024
    Public Shared REFRESH_CURVE As Integer = 2048
    ''' <summary>
    ''' The combined mask is 1663, covering the zoom, pan and both fit options; ROTATE_CW,
    ''' ROTATE_CCW and REFRESH_CURVE are not included.
    ''' </summary>
    Public Shared ALL_BUTTONS As Integer = ZOOM_IN Or ZOOM_OUT Or ZOOM_ALL Or PAN_UP Or PAN_DOWN Or PAN_LEFT Or PAN_RIGHT Or FIT_X_AXIS Or FIT_Y_AXIS
    Public Shared NO_BUTTONS As Integer = 0
    ''' <summary>
    ''' Width and height in pixels passed to every button that buildToolBar creates.
    ''' </summary>
    Public Shared BUTTON_WIDTH As Integer = 32
    Public Shared BUTTON_HEIGHT As Integer = 32
    Private mButtonOptions As Integer
    Private mDraw2DPanel As Draw2DPanel


    ''' <summary>
    ''' The panel is stored before buildToolBar runs because the click handlers are bound to methods
    ''' of that instance.
    ''' </summary>
    Public Sub New(ByVal draw2dPanel As Draw2DPanel, ByVal btnOptions As Integer)
        mDraw2DPanel = draw2dPanel
        mButtonOptions = btnOptions
        buildToolBar()
    End Sub 'end of new

    Public Property buttonOptions() As Integer
        Get
            Return mButtonOptions
        End Get
        Set(ByVal value As Integer)
            mButtonOptions = value
        End Set
    End Property

    ''' <summary>
    ''' Sets extra bits without clearing existing ones; options 3 plus 64 gives 67. The buttons
    ''' already on the bar are not rebuilt.
    ''' </summary>
    Public Sub addButtonOptions(ByVal options As Integer)
        buttonOptions = buttonOptions Or options
    End Sub 'end of sub addvuttonOptions

    ''' <summary>
    ''' Creates all twelve buttons up front, gives each an image from the project resources and a
    ''' tooltip, wires Click handlers to mDraw2DPanel, and then adds only the flagged buttons.
    ''' </summary>
    Private Sub buildToolBar()

        ' With AutoSize the bar grows to fit its buttons but never shrinks below 200 by 40 pixels.
        Me.MinimumSize = New System.Drawing.Size(200, 40)
        Me.AutoSize = True
        Me.Width = Me.Width 'width

        'declare buttons
        Dim panDownButton As New WrappedButton("", BUTTON_WIDTH, BUTTON_HEIGHT, "ToolTip is not set.")
        Dim panUpButton As New WrappedButton("", BUTTON_WIDTH, BUTTON_HEIGHT, "ToolTip is not set.")
        Dim panRightButton As New WrappedButton("", BUTTON_WIDTH, BUTTON_HEIGHT, "ToolTip is not set.")
        Dim panLeftButton As New WrappedButton("", BUTTON_WIDTH, BUTTON_HEIGHT, "ToolTip is not set.")
        Dim rotateCWButton As New WrappedButton("", BUTTON_WIDTH, BUTTON_HEIGHT, "ToolTip is not set.")
        Dim rotateCCWButton As New WrappedButton("", BUTTON_WIDTH, BUTTON_HEIGHT, "ToolTip is not set.")
        Dim zoomAllButton As New WrappedButton("", BUTTON_WIDTH, BUTTON_HEIGHT, "Fit view.")
        Dim zoomInButton As New WrappedButton("", BUTTON_WIDTH, BUTTON_HEIGHT, "ToolTip is not set.")
        Dim zoomOutButton As New WrappedButton("", BUTTON_WIDTH, BUTTON_HEIGHT, "ToolTip is not set.")
        Dim fitHorizontalButton As New WrappedButton("", BUTTON_WIDTH, BUTTON_HEIGHT, "Fit axis X.")
        Dim fitVeritalButton As New WrappedButton("", BUTTON_WIDTH, BUTTON_HEIGHT, "Fit axis Y.")
        Dim refreshButton As New WrappedButton("", BUTTON_WIDTH, BUTTON_HEIGHT, "")

        zoomInButton.Image = My.Resources.ZoomIn
        zoomInButton.setTooltip("Zoom In")
        AddHandler zoomInButton.Click, New EventHandler(AddressOf mDraw2DPanel.zoomInButton_actionPerformed)
        zoomOutButton.Image = My.Resources.ZoomOut
        zoomOutButton.setTooltip("Zoom Out")
        AddHandler zoomOutButton.Click, New EventHandler(AddressOf mDraw2DPanel.zoomOutButton_actionPerformed)
        panRightButton.Image = My.Resources.Arrow2Right
        panRightButton.setTooltip("Pan Right")
        AddHandler panRightButton.Click, New EventHandler(AddressOf mDraw2DPanel.panRightButton_actionPerformed)
        panLeftButton.Image = My.Resources.Arrow2Left
        panLeftButton.setTooltip("Pan Left")
        AddHandler panLeftButton.Click, New EventHandler(AddressOf mDraw2DPanel.panLeftButton_actionPerformed)
        panDownButton.Image = My.Resources.Arrow2Down
        panDownButton.setTooltip("Pan Down")
        AddHandler panDownButton.Click, New EventHandler(AddressOf mDraw2DPanel.panDownButton_actionPerformed)
        panUpButton.Image = My.Resources.Arrow2Up
        panUpButton.setTooltip("Pan Up")
        AddHandler panUpButton.Click, New EventHandler(AddressOf mDraw2DPanel.panUpButton_actionPerformed)
        rotateCWButton.Image = My.Resources.ArrowCW
        rotateCWButton.setTooltip("Rotate Clockwise")
        AddHandler rotateCWButton.Click, New EventHandler(AddressOf mDraw2DPanel.rotateCWButton_actionPerformed)
        rotateCCWButton.Image = My.Resources.ArrowCCW
        rotateCCWButton.setTooltip("Rotate Counter-Clockwise")
        AddHandler rotateCCWButton.Click, New EventHandler(AddressOf mDraw2DPanel.rotateCCWButton_actionPerformed)

        zoomAllButton.Image = My.Resources.FullScreen
        zoomAllButton.setTooltip("Zoom All")
        AddHandler zoomAllButton.Click, New EventHandler(AddressOf mDraw2DPanel.panAllButton_actionPerformed)
        fitHorizontalButton.Image = My.Resources.FitHorizontal
        fitHorizontalButton.setTooltip("Horizontal Fit")
        AddHandler fitHorizontalButton.Click, New EventHandler(AddressOf mDraw2DPanel.scaleXAxis)
        fitVeritalButton.Image = My.Resources.FitVertical
        fitVeritalButton.setTooltip("Vertical Fit")
        AddHandler fitVeritalButton.Click, New EventHandler(AddressOf mDraw2DPanel.scaleYAxis)
        refreshButton.Image = My.Resources.Refresh
        refreshButton.setTooltip("Refresh")

        ' The add order fixes both the left-to-right layout and the indices that getButton sees:
        ' zoom all, zoom in, zoom out, pan left, right, up, down, rotate CCW, CW, fit X, fit Y,
        ' refresh. Unset buttons are skipped, so with options 6 index 0 is zoom all and index 1 is
        ' zoom out.
        If (isButtonActive(ZOOM_ALL)) Then
            Me.Controls.Add(zoomAllButton)
        End If
        If (isButtonActive(ZOOM_IN)) Then
            Me.Controls.Add(zoomInButton)
        End If
        If (isButtonActive(ZOOM_OUT)) Then
            Me.Controls.Add(zoomOutButton)
        End If
        If (isButtonActive(PAN_LEFT)) Then
            Me.Controls.Add(panLeftButton)
        End If
        If (isButtonActive(PAN_RIGHT)) Then
            Me.Controls.Add(panRightButton)
        End If
        If (isButtonActive(PAN_UP)) Then
            Me.Controls.Add(panUpButton)
        End If
        If (isButtonActive(PAN_DOWN)) Then
            Me.Controls.Add(panDownButton)
        End If
        If (isButtonActive(ROTATE_CCW)) Then
            Me.Controls.Add(rotateCCWButton)
        End If
        If (isButtonActive(ROTATE_CW)) Then
            Me.Controls.Add(rotateCWButton)
        End If
        If (isButtonActive(FIT_X_AXIS)) Then
            Me.Controls.Add(fitHorizontalButton)
        End If
        If (isButtonActive(FIT_Y_AXIS)) Then
            Me.Controls.Add(fitVeritalButton)
        End If

        If (isButtonActive(REFRESH_CURVE)) Then
            Me.Controls.Add(refreshButton)
        End If

    End Sub 'end of private buildToolBar

    ''' <summary>
    ''' True only when every bit of buttonOption is set in the stored mask, so an argument of 3
    ''' needs both zoom flags; an argument of 0 always yields True.
    ''' </summary>
    Public Function isButtonActive(ByVal buttonOption As Integer)
        Return (mButtonOptions And buttonOption) = buttonOption
    End Function

    ''' <summary>
    ''' The index counts only the buttons actually added, in the order buildToolBar added them; an
    ''' index at or past the count returns Nothing.
    ''' </summary>
    Public Function getButton(ByVal indx As Integer) As Button
        If (indx >= Me.Controls.Count) Then
            Return Nothing
        End If
        Return Me.Controls(indx)
    End Function

End Class
End Namespace
