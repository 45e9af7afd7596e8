' Implements a button control drawn from three bitmap slices: a left cap, a middle that stretches,
' and a right cap. ReloadBitmapsFromResources cuts each resource sheet into five masked state
' frames, which makes fifteen frame bitmaps in all. OnPaint picks a left, middle and right triplet
' from Enabled and the current visual state, draws it over BackColor, and then draws the caption.
' Mouse and key handlers move the state between Normal, Hover and Pressed. A release over the
' control starts a two-frame timer animation whose last tick raises Click, because the standard
' click style is turned off. BackColor follows the parent's BackColor through a hooked event until
' other code assigns BackColor.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

<System.ComponentModel.DesignerCategory("Code")>
<System.ComponentModel.DefaultEvent("Click")>
<System.ComponentModel.ToolboxItem(True)>
<System.Drawing.ToolboxBitmap(GetType(FrontierRgnwndButtonControl), "FrontierRgnwndButtonControlIcon.bmp")>
Partial Public Class FrontierRgnwndButtonControl
    Inherits System.Windows.Forms.UserControl

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        ' Disable Click while allowing all other mouse events to propagate:
        ' Keep DoubleClick disabled as well (safer for button-like behavior).
        Me.SetStyle(ControlStyles.StandardClick Or ControlStyles.StandardDoubleClick, False)

        ' Keep good paint behavior and focus handling.
        Me.SetStyle(ControlStyles.UserPaint Or
                ControlStyles.AllPaintingInWmPaint Or
                ControlStyles.OptimizedDoubleBuffer Or
                ControlStyles.ResizeRedraw Or
                ControlStyles.Selectable, True)

        ' Selectable together with TabStop lets the control take keyboard focus, which Space and
        ' Enter in OnKeyDown and OnKeyUp depend on. Mouse clicks reach Click only through
        ' AnimTimer_Tick, because StandardClick is turned off above.
        Me.TabStop = True


        'Add any initialization after the InitializeComponent() call

        If (Me.ForeColor = System.Drawing.SystemColors.ControlText) Then
            ' Only a ForeColor still equal to SystemColors.ControlText is replaced with black; any
            ' other colour already in place is kept.
            Me.ForeColor = Color.Black
        End If

        If (Me.Font Is Nothing) OrElse Me.Font.Equals(Control.DefaultFont) Then
            ' The font is replaced only when none is set or it still equals the default control
            ' font, so a font assigned earlier survives.
            Me.Font = New Font("Microsoft Sans Serif", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
        End If

        ' StartClickAnimation sets the interval again on every start, so later AnimationDelayMs
        ' changes also apply.
        _animTimer.Interval = _animationDelayMs
        AddHandler _animTimer.Tick, AddressOf AnimTimer_Tick

        ' Frames are built before the first paint. If a resource is missing, every frame stays
        ' Nothing and only the background and caption are drawn.
        ReloadBitmapsFromResources()
        ' The control grows to at least 140 by 30 here but is never shrunk.
        UpdatePreferredSize()

    End Sub

#Region "Control properties and fields"

    ''' <summary>
    ''' While Enabled, _state decides which frame triplet GetCurrentTriplet returns. When the
    ''' control is disabled, Enabled alone decides.
    ''' </summary>
    Private _state As VisualState = VisualState.Normal
    ''' <summary>
    ''' When pressing or animating ends, this flag decides whether the state returns to Hover or to
    ''' Normal.
    ''' </summary>
    Private _mouseInside As Boolean
    ''' <summary>
    ''' True only between a left button down and its release; it keeps MouseEnter from switching a
    ''' held button to Hover.
    ''' </summary>
    Private _mouseDown As Boolean
    Private _caption As String = "Button"

    '### Aliased caption control & text layout
    Private _useAliasedText As Boolean = True
    Private _textOffsetY As Integer = 0
    ''' <summary>
    ''' The setters clamp both paddings to zero or more, and GetTextRect insets both sides by
    ''' whichever padding is larger.
    ''' </summary>
    Private _textPaddingLeft As Integer = 10
    Private _textPaddingRight As Integer = 10

    ' Animation timing
    Private _animationDelayMs As Integer = 18   ' per-frame delay (ms)

    ' BackColor synchronization with parent
    Private _snapBackColorToParent As Boolean = True
    ''' <summary>
    ''' Becomes True on any BackColor change not made by ApplyParentBackColorIfApplicable. Nothing
    ''' resets it once True, so parent syncing then stops for good.
    ''' </summary>
    Private _userBackColorSet As Boolean = False
    ''' <summary>
    ''' True only during the assignment in ApplyParentBackColorIfApplicable, so OnBackColorChanged
    ''' can tell that change apart from any other.
    ''' </summary>
    Private _internalBackColorChange As Boolean = False
    ''' <summary>The parent whose BackColorChanged is hooked, so a move unhooks it.</summary>
    Private _hookedParent As Control = Nothing

    Private ReadOnly _animTimer As New Timer()
    ''' <summary>
    ''' Holds FrameKind values as integers, played from index 0. An empty array means no animation
    ''' is queued.
    ''' </summary>
    Private _animSequence As Integer() = New Integer() {}
    Private _animIndex As Integer = 0
    ''' <summary>
    ''' Tells the final tick whether to raise Click.
    ''' </summary>
    Private _animRaiseClick As Boolean = False

    ' Oneshot bitmaps (sources)
    Private _L_Disabled, _L_ClickA, _L_ClickB, _L_Hover, _L_Normal As Bitmap
    ''' <summary>
    ''' Each row of fields holds the five state frames of one slice: L is drawn as the left cap, M
    ''' as the stretched middle and R as the right cap. All frames are FrameH pixels high.
    ''' </summary>
    Private _M_Disabled, _M_ClickA, _M_ClickB, _M_Hover, _M_Normal As Bitmap
    Private _R_Disabled, _R_ClickA, _R_ClickB, _R_Hover, _R_Normal As Bitmap

    ' Constants for dimensions
    Private Const FrameH As Integer = 22

    '### Flag to suppress recursive base click
    Private _suppressBaseClick As Boolean = False

    ''' <summary>
    ''' OnEnabledChanged assigns Disabled, but painting tests Enabled first. Animating hands the
    ''' frame choice to the animation sequence.
    ''' </summary>
    Private Enum VisualState
        Normal
        Hover
        Pressed
        Animating
        Disabled
    End Enum

    ''' <summary>
    ''' The order matches the rows BuildSegmentFrames reads, Disabled, ClickA, ClickB, Hover,
    ''' Normal, in both the mask rows 0 to 4 and the image rows 5 to 9.
    ''' </summary>
    Private Enum FrameKind
        Disabled
        ClickA
        ClickB
        Hover
        Normal
    End Enum

#End Region

#Region "Public Caption properties"

    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("Button caption drawn centered on the button.")>
    Public Property Caption As String
        Get
            Return _caption
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so OnPaint has a string to draw.
            _caption = If(value, "")
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("If True, draws caption with aliased (single-bit) text. If False, anti-aliased.")>
    Public Property UseAliasedText As Boolean
        Get
            Return _useAliasedText
        End Get
        Set(value As Boolean)
            _useAliasedText = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Layout")>
    <System.ComponentModel.Description("Vertical pixel offset applied to text (negative moves up).")>
    Public Property TextOffsetY As Integer
        Get
            Return _textOffsetY
        End Get
        Set(value As Integer)
            _textOffsetY = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Layout")>
    Public Property TextPaddingLeft As Integer
        Get
            Return _textPaddingLeft
        End Get
        Set(value As Integer)
            ' Negative values are clamped to zero.
            _textPaddingLeft = Math.Max(0, value)
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Layout")>
    Public Property TextPaddingRight As Integer
        Get
            Return _textPaddingRight
        End Get
        Set(value As Integer)
            _textPaddingRight = Math.Max(0, value)
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Behavior")>
    <System.ComponentModel.Description("Delay per frame (ms) when playing the click animation (B -> A).")>
    Public Property AnimationDelayMs As Integer
        Get
            Return _animationDelayMs
        End Get
        Set(value As Integer)
            ' Values below 1 are raised to 1, so both 0 and -5 give a 1 ms timer interval.
            If value < 1 Then value = 1
            _animationDelayMs = value
            _animTimer.Interval = _animationDelayMs
        End Set
    End Property

    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("If True, and if you have not explicitly set BackColor, the control will snap its BackColor to its parent BackColor.")>
    Public Property SnapBackColorToParent As Boolean
        Get
            Return _snapBackColorToParent
        End Get
        Set(value As Boolean)
            _snapBackColorToParent = value
            ' Turning snapping off keeps the current BackColor. Turning it on copies the parent's
            ' colour at once, unless BackColor was already assigned by other code.
            If value Then ApplyParentBackColorIfApplicable()
        End Set
    End Property

    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("If True, draws a focus rectangle when focused.")>
    Public Property DrawFocusRect As Boolean = True

#End Region

#Region "Handy method for reloading the bitmap graphic Resources"

    ''' <summary>
    ''' Reloads the three master BMPs from My.Resources and rebuilds the frames of all five states.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")>
    <System.ComponentModel.Description("Reload the BMP frames from embedded resources (My.Resources.buttonbeginning2/buttonmiddle/buttonend).")>
    Public Sub ReloadBitmapsFromResources()
        ' Any running animation and its pending Click are cancelled before the frames it paints
        ' from are disposed.
        StopAnyAnimation()
        DisposeAllFrames()

        Dim srcBegin As Bitmap = Nothing
        Dim srcMiddle As Bitmap = Nothing
        Dim srcEnd As Bitmap = Nothing

        Try
            srcBegin = My.Resources.buttonbeginning2
        Catch
            srcBegin = Nothing
        End Try

        Try
            srcMiddle = My.Resources.buttonmiddle
        Catch
            srcMiddle = Nothing
        End Try

        Try
            srcEnd = My.Resources.buttonend
        Catch
            srcEnd = Nothing
        End Try

        ' DisposeAllFrames has already set every frame field to Nothing, so a failed read here
        ' makes OnPaint skip the three-slice drawing.
        If srcBegin Is Nothing OrElse srcMiddle Is Nothing OrElse srcEnd Is Nothing Then
            ' Keep existing frames if any; otherwise control will draw nothing (acceptable)
            Me.Invalidate()
            Return
        End If

        ' Frames are cut from copies. Both the copies and the resource bitmaps are disposed once
        ' all fifteen frames are built.
        Dim bmBegin As New Bitmap(srcBegin)
        Dim bmMiddle As New Bitmap(srcMiddle)
        Dim bmEnd As New Bitmap(srcEnd)

        ' Each call fills one slice's five ByRef fields with new bitmaps, which this control holds
        ' until the next DisposeAllFrames.
        BuildSegmentFrames(bmBegin, _L_Disabled, _L_ClickA, _L_ClickB, _L_Hover, _L_Normal)
        BuildSegmentFrames(bmMiddle, _M_Disabled, _M_ClickA, _M_ClickB, _M_Hover, _M_Normal)
        BuildSegmentFrames(bmEnd, _R_Disabled, _R_ClickA, _R_ClickB, _R_Hover, _R_Normal)

        bmBegin.Dispose()
        bmMiddle.Dispose()
        bmEnd.Dispose()
        ' Each resource getter returns a fresh bitmap, so those go too.
        srcBegin.Dispose() : srcMiddle.Dispose() : srcEnd.Dispose()

        Me.Invalidate()
    End Sub

#End Region

#Region "Parent BackColor signaling"

    Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
        MyBase.OnBackColorChanged(e)
        ' Any change not flagged as internal counts as a user choice and stops later parent
        ' syncing.
        If Not _internalBackColorChange Then _userBackColorSet = True
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        MyBase.OnParentChanged(e)
        'listen to parent's BackColor
        Try
            ' Removing from the parent it was added to before adding keeps the handler from being
            ' attached twice, also when the same parent is assigned again.
            If _hookedParent IsNot Nothing Then RemoveHandler _hookedParent.BackColorChanged, AddressOf Parent_BackColorChanged
            If Me.Parent IsNot Nothing Then
                AddHandler Me.Parent.BackColorChanged, AddressOf Parent_BackColorChanged
            End If
            ' Recording the new parent, or Nothing, lets the next parent change unhook the handler
            ' from the right control.
            _hookedParent = Me.Parent
        Catch
            ' If some designer weird stuff happens as Parent becomes Nothing toward the end of disposal cycle, ignore, just synchronize as-is
        End Try
        ' A control moved into a new container takes that container's colour, unless BackColor was
        ' assigned by other code.
        ApplyParentBackColorIfApplicable()
    End Sub

    Private Sub Parent_BackColorChanged(ByVal sender As Object, ByVal e As EventArgs)
        ApplyParentBackColorIfApplicable()
    End Sub

    Private Sub ApplyParentBackColorIfApplicable()
        If Not _snapBackColorToParent Then Exit Sub
        If Me.Parent Is Nothing Then Exit Sub
        If _userBackColorSet Then Exit Sub

        ' The flag brackets the assignment so the OnBackColorChanged it triggers does not mark the
        ' colour as user-set. Without it, the first sync would turn syncing off.
        _internalBackColorChange = True
        Me.BackColor = Me.Parent.BackColor
        _internalBackColorChange = False

        ' treat as non-user-set so future parent changes keep flowing through
        _userBackColorSet = False
    End Sub

#End Region

#Region "Paint"

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' The client area is filled first because frame pixels made transparent by
        ' ApplyMaskToFrame show what lies beneath them, so BackColor shows around the button's
        ' edges.
        Using backBrush As New SolidBrush(Me.BackColor)
            e.Graphics.FillRectangle(backBrush, Me.ClientRectangle)
        End Using

        ' Nearest-neighbour sampling with half-pixel offset keeps the stretched middle slice
        ' hard-edged instead of blending neighbouring columns.
        e.Graphics.SmoothingMode = SmoothingMode.None
        e.Graphics.PixelOffsetMode = PixelOffsetMode.Half
        e.Graphics.InterpolationMode = InterpolationMode.NearestNeighbor

        Dim l As Bitmap = Nothing
        Dim m As Bitmap = Nothing
        Dim r As Bitmap = Nothing
        ' If any of the three slices is Nothing, no bitmap is drawn.
        GetCurrentTriplet(l, m, r)
        If (l IsNot Nothing AndAlso m IsNot Nothing AndAlso r IsNot Nothing) Then
            DrawThreeSlice(e.Graphics, l, m, r)
        End If

        Dim textRect As Rectangle = GetTextRect()
        e.Graphics.TextRenderingHint = If(_useAliasedText, System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit, System.Drawing.Text.TextRenderingHint.AntiAliasGridFit)

        ' Draw text
        Using b As New SolidBrush(If(Me.Enabled, Me.ForeColor, SystemColors.GrayText))
            ' LineLimit shows only whole lines that fit, and EllipsisCharacter trims an overlong
            ' caption. The text is centered both ways in the padded rectangle.
            Using fmt As New StringFormat(StringFormatFlags.LineLimit)
                fmt.Alignment = StringAlignment.Center
                fmt.LineAlignment = StringAlignment.Center
                fmt.Trimming = StringTrimming.EllipsisCharacter
                e.Graphics.DrawString(_caption, Me.Font, b, textRect, fmt)
            End Using
        End Using

        ' Optional but helpful reminder of focus for the control
        If DrawFocusRect AndAlso Me.Focused AndAlso Me.ShowFocusCues Then
            Dim focusRect As Rectangle = Me.ClientRectangle
            ' Inset 2 pixels on every side; a 140 by 30 control gets a 136 by 26 rectangle at 2,2.
            focusRect.Inflate(-2, -2)
            ControlPaint.DrawFocusRectangle(e.Graphics, focusRect)
        End If

    End Sub

    Private Sub DrawThreeSlice(g As Graphics, leftBmp As Bitmap, midBmp As Bitmap, rightBmp As Bitmap)
        ' Frames are centered vertically: with a client height of 30, top is (30 - 22) \ 2 = 4. A
        ' client shorter than 22 pins the frames to the top.
        Dim top As Integer = (Me.ClientSize.Height - FrameH) \ 2
        If top < 0 Then top = 0

        Dim leftW As Integer = leftBmp.Width
        Dim rightW As Integer = rightBmp.Width
        Dim midW As Integer = 0

        Dim total As Integer = Me.ClientSize.Width
        If total <= 0 Then Exit Sub

        ' The middle fills whatever the caps leave. With width 140 and 4 pixel caps, the middle is
        ' 132 wide at x 4 and the right cap starts at x 136.
        Dim midTargetW As Integer = total - leftW - rightW
        ' midW is zero, so this only turns a negative width into 0.
        If midTargetW < midW Then midTargetW = midW

        ' When the caps alone are wider than the control, the middle is skipped and the right cap
        ' is drawn flush right over the left one. With total 6 and two 4 pixel caps, the left
        ' covers x 0 to 3 and the right covers x 2 to 5.
        If leftW + rightW > total Then
            g.DrawImage(leftBmp, New Rectangle(0, top, Math.Min(leftW, total), FrameH), New Rectangle(0, 0, Math.Min(leftW, total), FrameH), GraphicsUnit.Pixel)
            Dim rx As Integer = Math.Max(0, total - rightW)
            Dim rw As Integer = Math.Min(rightW, total)
            g.DrawImage(rightBmp, New Rectangle(rx, top, rw, FrameH), New Rectangle(0, 0, rw, FrameH), GraphicsUnit.Pixel)
        Else
            g.DrawImage(leftBmp, New Rectangle(0, top, leftW, FrameH), New Rectangle(0, 0, leftW, FrameH), GraphicsUnit.Pixel)
            If midTargetW > 0 Then
                ' The source spans the whole middle bitmap, so its columns are stretched to
                ' midTargetW.
                g.DrawImage(midBmp, New Rectangle(leftW, top, midTargetW, FrameH), New Rectangle(0, 0, midBmp.Width, FrameH), GraphicsUnit.Pixel)
            End If
            g.DrawImage(rightBmp, New Rectangle(leftW + midTargetW, top, rightW, FrameH), New Rectangle(0, 0, rightW, FrameH), GraphicsUnit.Pixel)
        End If
    End Sub

    Private Function GetTextRect() As Rectangle
        Dim r As Rectangle = Me.ClientRectangle
        ' Both sides use the larger padding, which keeps the rectangle centered on the control.
        ' With paddings 4 and 16 on a 140 wide control, the text rectangle starts at x 16 and is
        ' 108 wide.
        Dim pad As Integer = Math.Max(0, Math.Max(_textPaddingLeft, _textPaddingRight))
        r.Inflate(-pad, 0)
        ' Only Y moves and the height stays the same, so a negative offset lifts the whole
        ' rectangle.
        r.Y += _textOffsetY
        Return r
    End Function

#End Region

    Private Sub GetCurrentTriplet(ByRef leftBmp As Bitmap, ByRef midBmp As Bitmap, ByRef rightBmp As Bitmap)
        ' Disabled frames win over any state because Enabled is tested before _state.
        If Not Me.Enabled Then
            leftBmp = _L_Disabled
            midBmp = _M_Disabled
            rightBmp = _R_Disabled
            Exit Sub
        End If

        Select Case _state
            Case VisualState.Normal
                leftBmp = _L_Normal
                midBmp = _M_Normal
                rightBmp = _R_Normal
            Case VisualState.Hover
                ' Hover and click frames fall back to Normal when Nothing. Normal has no fallback,
                ' and Nothing there makes OnPaint skip the bitmaps.
                leftBmp = If(_L_Hover, _L_Normal)
                midBmp = If(_M_Hover, _M_Normal)
                rightBmp = If(_R_Hover, _R_Normal)
            Case VisualState.Pressed
                leftBmp = If(_L_ClickA, _L_Normal)
                midBmp = If(_M_ClickA, _M_Normal)
                rightBmp = If(_R_ClickA, _R_Normal)
            Case VisualState.Animating
                Dim f As FrameKind = FrameKind.Normal
                ' An empty sequence or an out-of-range index shows the Normal frames.
                If _animSequence IsNot Nothing AndAlso _animSequence.Length > 0 AndAlso _animIndex >= 0 AndAlso _animIndex < _animSequence.Length Then
                    f = CType(_animSequence(_animIndex), FrameKind)
                End If
                ' For the sequence ClickB then ClickA, index 0 paints ClickB and index 1 paints
                ' ClickA.
                Select Case f
                    Case FrameKind.ClickA
                        leftBmp = If(_L_ClickA, _L_Normal)
                        midBmp = If(_M_ClickA, _M_Normal)
                        rightBmp = If(_R_ClickA, _R_Normal)
                    Case FrameKind.ClickB
                        leftBmp = If(_L_ClickB, _L_Normal)
                        midBmp = If(_M_ClickB, _M_Normal)
                        rightBmp = If(_R_ClickB, _R_Normal)
                    Case FrameKind.Hover
                        leftBmp = If(_L_Hover, _L_Normal)
                        midBmp = If(_M_Hover, _M_Normal)
                        rightBmp = If(_R_Hover, _R_Normal)
                    Case Else
                        leftBmp = _L_Normal
                        midBmp = _M_Normal
                        rightBmp = _R_Normal
                End Select
            Case Else
                leftBmp = _L_Normal
                midBmp = _M_Normal
                rightBmp = _R_Normal
        End Select
    End Sub

#Region "Keyboard, mouse, and animation"

    Protected Overrides Sub OnClick(e As EventArgs)
        ' Base Click is dropped between a qualifying release and the end of the animation.
        ' AnimTimer_Tick calls MyBase.OnClick directly, which skips this check.
        If _suppressBaseClick Then
            Exit Sub
        End If
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        ' Recorded before the Enabled check, so a later re-enable or animation end restores the
        ' state that matches the pointer.
        _mouseInside = True
        If Not Me.Enabled Then Exit Sub
        ' During animation the hover look waits; the last tick picks Hover from _mouseInside.
        If _state = VisualState.Animating Then Exit Sub
        If _mouseDown Then Exit Sub
        _state = VisualState.Hover
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _mouseInside = False
        If Not Me.Enabled Then Exit Sub
        If _state = VisualState.Animating Then Exit Sub
        ' This resets to Normal even while _mouseDown is set.
        _state = VisualState.Normal
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If Not Me.Enabled Then Exit Sub
        ' Only the left button presses; other buttons just reach the base events.
        If e.Button <> MouseButtons.Left Then Exit Sub
        Me.Focus()
        _mouseDown = True
        ' A press during an animation cancels it together with its pending Click.
        StopAnyAnimation()
        _state = VisualState.Pressed
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Not Me.Enabled Then Exit Sub
        If e.Button <> MouseButtons.Left Then Exit Sub
        ' The release point decides: inside the client area it starts the animation that ends in
        ' Click; outside, it only restores Hover or Normal.
        Dim wasInside As Boolean = _
                    Me.ClientRectangle.Contains(e.Location)
        _mouseDown = False
        If wasInside Then
            ' Suppress base click and drive through animation
            _suppressBaseClick = True
            StartClickAnimation(raiseClickAtEnd:=True)
        Else
            _state = If(_mouseInside, VisualState.Hover, VisualState.Normal)
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If Not Me.Enabled Then Exit Sub
        If e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress keeps a KeyPress from being raised for these keys.
            e.Handled = True : e.SuppressKeyPress = True
            StopAnyAnimation()
            _state = VisualState.Pressed
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        MyBase.OnKeyUp(e)
        If Not Me.Enabled Then Exit Sub
        ' Only a key whose key down showed the pressed look here clicks.
        If (e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter) AndAlso _state = VisualState.Pressed Then
            e.Handled = True : e.SuppressKeyPress = True
            ' Suppress base click and drive through animation
            _suppressBaseClick = True
            ' A key click arrives after the same two-frame animation as a mouse release.
            StartClickAnimation(raiseClickAtEnd:=True)
        End If
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        StopAnyAnimation()
        ' Disabling cancels any animation and its pending Click. Re-enabling returns to Hover or
        ' Normal according to _mouseInside.
        _state = If(Me.Enabled, If(_mouseInside, VisualState.Hover, VisualState.Normal), VisualState.Disabled)
        Me.Invalidate()
    End Sub

    Private Sub StartClickAnimation(raiseClickAtEnd As Boolean)
        StopAnyAnimation()
        ' With the default 18 ms delay, ClickB shows at once, ClickA after about 18 ms, and Click
        ' is raised on the second tick, about 36 ms after the release.
        _animSequence = New Integer() {CInt(FrameKind.ClickB), CInt(FrameKind.ClickA)}
        _animIndex = 0
        _animRaiseClick = raiseClickAtEnd
        _state = VisualState.Animating
        _animTimer.Interval = _animationDelayMs
        _animTimer.Start()
        Me.Invalidate()
    End Sub

    Private Sub StopAnyAnimation()
        If _animTimer.Enabled Then _animTimer.Stop()
        _animSequence = New Integer() {}
        _animIndex = 0
        _animRaiseClick = False
        ' Clearing the flag here means a cancel or restart drops a queued Click instead of leaving
        ' base clicks blocked.
        _suppressBaseClick = False
    End Sub

    Private Sub AnimTimer_Tick(sender As Object, e As EventArgs)
        ' A tick with no sequence only restores the resting state and stops the timer.
        If _animSequence Is Nothing OrElse _animSequence.Length = 0 Then
            _animTimer.Stop()
            _state = If(_mouseInside, VisualState.Hover, VisualState.Normal)
            Me.Invalidate()
            _suppressBaseClick = False
            Exit Sub
        End If

        ' The index advances before the end check, so a two-entry sequence takes two ticks: index
        ' 1 shows the second frame and index 2 ends the animation.
        _animIndex += 1

        If _animIndex >= _animSequence.Length Then
            _animTimer.Stop()
            _state = If(_mouseInside, VisualState.Hover, VisualState.Normal)
            Me.Invalidate()
            If _animRaiseClick Then
                _animRaiseClick = False
                ' The flag is cleared before raising Click, so handlers run with the control
                ' already back in its resting state.
                _suppressBaseClick = False
                MyBase.OnClick(EventArgs.Empty)
            Else
                _suppressBaseClick = False
            End If
            Exit Sub
        End If

        Me.Invalidate()
    End Sub

#End Region

#Region "Default sizing"

    Private Sub UpdatePreferredSize()
        Dim minH As Integer = 30
        ' Sizes only grow: 200 by 24 becomes 200 by 30, and 100 by 40 becomes 140 by 40.
        If Me.Height < minH Then Me.Height = minH
        If Me.Width < 140 Then Me.Width = 140
    End Sub

#End Region

#Region "Extract rows and build the segment frames"

    Private Sub BuildSegmentFrames( _
        sheet As Bitmap, _
        ByRef outDisabled As Bitmap, _
        ByRef outClickA As Bitmap, _
        ByRef outClickB As Bitmap, _
        ByRef outHover As Bitmap, _
        ByRef outNormal As Bitmap)

        ' Extract ten canonical rows (stacked in one column)
        Dim bDisabledMask As Bitmap = ExtractFrame(sheet, 0)
        Dim bClickAMask As Bitmap = ExtractFrame(sheet, 1)
        Dim bClickBMask As Bitmap = ExtractFrame(sheet, 2)
        Dim bHoverMask As Bitmap = ExtractFrame(sheet, 3)
        Dim bNormalMask As Bitmap = ExtractFrame(sheet, 4)

        Dim bDisabledVisual As Bitmap = ExtractFrame(sheet, 5)
        Dim bClickAVisual As Bitmap = ExtractFrame(sheet, 6)
        Dim bClickBVisual As Bitmap = ExtractFrame(sheet, 7)
        Dim bHoverVisual As Bitmap = ExtractFrame(sheet, 8)
        Dim bNormalVisual As Bitmap = ExtractFrame(sheet, 9)

        ' Image row n + 5 is paired with mask row n, so each frame takes its colours from the
        ' lower half and its transparency from the upper half.
        outDisabled = ApplyMaskToFrame(bDisabledVisual, bDisabledMask)
        outClickA = ApplyMaskToFrame(bClickAVisual, bClickAMask)
        outClickB = ApplyMaskToFrame(bClickBVisual, bClickBMask)
        outHover = ApplyMaskToFrame(bHoverVisual, bHoverMask)
        outNormal = ApplyMaskToFrame(bNormalVisual, bNormalMask)

        ' All ten intermediate bitmaps are disposed; only the five masked results leave this
        ' method.
        bDisabledMask.Dispose()
        bClickAMask.Dispose()
        bClickBMask.Dispose()
        bHoverMask.Dispose()
        bNormalMask.Dispose()

        bDisabledVisual.Dispose()
        bClickAVisual.Dispose()
        bClickBVisual.Dispose()
        bHoverVisual.Dispose()
        bNormalVisual.Dispose()
    End Sub

    Private Function ExtractFrame(sheet As Bitmap, frameIndex As Integer) As Bitmap
        Dim w As Integer = sheet.Width
        ' Row frameIndex starts at frameIndex * FrameH, so index 3 reads y 66 to 87 and index 9
        ' reads y 198 to 219. A full sheet is therefore 220 pixels high.
        Dim src As New Rectangle(0, frameIndex * FrameH, w, FrameH)
        Dim dest As New Bitmap(w, FrameH, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(dest)
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = PixelOffsetMode.Half
            g.SmoothingMode = SmoothingMode.None
            g.DrawImage(sheet, New Rectangle(0, 0, w, FrameH), src, GraphicsUnit.Pixel)
        End Using
        Return dest
    End Function

    Private Function ApplyMaskToFrame(visual32 As Bitmap, mask32 As Bitmap) As Bitmap
        Dim w As Integer = visual32.Width
        Dim h As Integer = visual32.Height
        ' Both inputs become fresh 32bpp ARGB copies so LockBits reads them in one layout. The
        ' copies are disposed in Finally.
        Dim src As Bitmap = To32bppArgb(visual32)
        Dim m As Bitmap = To32bppArgb(mask32)
        Dim dst As New Bitmap(w, h, PixelFormat.Format32bppArgb)

        Dim rect As New Rectangle(0, 0, w, h)
        Dim dataSrc As BitmapData = Nothing
        Dim dataMask As BitmapData = Nothing
        Dim dataDst As BitmapData = Nothing

        Try
            dataSrc = src.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            dataMask = m.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            dataDst = dst.LockBits(rect, ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)

            Dim srcStride As Integer = dataSrc.Stride
            Dim maskStride As Integer = dataMask.Stride
            Dim dstStride As Integer = dataDst.Stride

            Dim srcScan As IntPtr = dataSrc.Scan0
            Dim maskScan As IntPtr = dataMask.Scan0
            Dim dstScan As IntPtr = dataDst.Scan0

            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    ' Each pixel takes 4 bytes and each row starts a stride apart, which can
                    ' exceed w * 4, so offsets are computed separately per bitmap.
                    Dim iSrc As Integer = y * srcStride + x * 4
                    Dim iMask As Integer = y * maskStride + x * 4
                    Dim iDst As Integer = y * dstStride + x * 4

                    ' A Format32bppArgb pixel is stored in memory as blue, green, red, alpha,
                    ' hence offsets 0 to 2. Source alpha is never read.
                    Dim mb As Byte = Runtime.InteropServices.Marshal.ReadByte(maskScan, iMask + 0)
                    Dim mg As Byte = Runtime.InteropServices.Marshal.ReadByte(maskScan, iMask + 1)
                    Dim mr As Byte = Runtime.InteropServices.Marshal.ReadByte(maskScan, iMask + 2)

                    Dim sb As Byte = Runtime.InteropServices.Marshal.ReadByte(srcScan, iSrc + 0)
                    Dim sg As Byte = Runtime.InteropServices.Marshal.ReadByte(srcScan, iSrc + 1)
                    Dim sr As Byte = Runtime.InteropServices.Marshal.ReadByte(srcScan, iSrc + 2)

                    ' Near-white mask pixels become fully transparent and all others fully opaque.
                    ' Mask 255,255,255 gives alpha 0, while 210,190,250 gives 255 because green is
                    ' not above 200.
                    Dim keepAlpha As Byte = If(mr > 200 AndAlso mg > 200 AndAlso mb > 200, CByte(0), CByte(255))

                    Runtime.InteropServices.Marshal.WriteByte(dstScan, iDst + 0, sb)
                    Runtime.InteropServices.Marshal.WriteByte(dstScan, iDst + 1, sg)
                    Runtime.InteropServices.Marshal.WriteByte(dstScan, iDst + 2, sr)
                    Runtime.InteropServices.Marshal.WriteByte(dstScan, iDst + 3, keepAlpha)
                Next
            Next
        Finally
            ' Only bitmaps that were locked are unlocked. dst is returned rather than disposed,
            ' and the caller owns it.
            If dataSrc IsNot Nothing Then src.UnlockBits(dataSrc)
            If dataMask IsNot Nothing Then m.UnlockBits(dataMask)
            If dataDst IsNot Nothing Then dst.UnlockBits(dataDst)
            src.Dispose()
            m.Dispose()
        End Try

        Return dst
    End Function

    Private Function To32bppArgb(b As Bitmap) As Bitmap
        Dim outB As New Bitmap(b.Width, b.Height, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(outB)
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = PixelOffsetMode.Half
            g.SmoothingMode = SmoothingMode.None
            ' Drawing into a rectangle of the bitmap's own pixel size keeps the copy one to one,
            ' whatever the source's pixel format.
            g.DrawImage(b, New Rectangle(0, 0, outB.Width, outB.Height))
        End Using
        Return outB
    End Function

#End Region

#Region "Dispose frames"

    Private Sub DisposeAllFrames()
        ' Each frame field ends up Nothing until BuildSegmentFrames fills it again.
        SafeDispose(_L_Disabled) : SafeDispose(_L_ClickA) : SafeDispose(_L_ClickB)
        SafeDispose(_L_Hover) : SafeDispose(_L_Normal)

        SafeDispose(_M_Disabled) : SafeDispose(_M_ClickA) : SafeDispose(_M_ClickB)
        SafeDispose(_M_Hover) : SafeDispose(_M_Normal)

        SafeDispose(_R_Disabled) : SafeDispose(_R_ClickA) : SafeDispose(_R_ClickB)
        SafeDispose(_R_Hover) : SafeDispose(_R_Normal)
    End Sub

    Private Sub SafeDispose(ByRef obj As Bitmap)
        Try
            If obj IsNot Nothing Then obj.Dispose()
        Catch
            ' ignore
        Finally
            ' obj is ByRef, so the caller's field becomes Nothing even if Dispose throws, and a
            ' repeat call does nothing.
            obj = Nothing
        End Try
    End Sub

#End Region

End Class
