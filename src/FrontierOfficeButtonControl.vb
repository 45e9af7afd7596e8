' Provides a custom-painted button that draws a small image tile beside a caption and raises Click
' only after a short press animation. At construction and on reload, a resource sprite sheet is
' sliced into 15x15 tiles. A white mask tile makes their background pixels transparent, and a
' grayscale copy is derived for the disabled look. Mouse and keyboard handlers move a private
' visual state between normal, hover, pressed and animating, and OnPaint picks the bitmap from
' that state. A timer steps through the press frames, and only its last tick clears the click
' suppression flag and calls OnClick. The control can also follow its parent's BackColor until the
' user sets BackColor directly.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

<DesignerCategory("Code")>
<DefaultEvent("Click")>
<ToolboxItem(True)>
<ToolboxBitmap(GetType(FrontierOfficeButtonControl), "FrontierOfficeButtonControl.bmp")>
Public Class FrontierOfficeButtonControl
    Inherits System.Windows.Forms.UserControl

    ' ===== Visual state =====
    Private Enum VisualState
        Normal = 0
        Hover = 1
        Pressed = 2
        Animating = 3
        Disabled = 4
    End Enum

    ''' <summary>
    ''' Chooses which bitmap GetCurrentBitmap returns. The mouse and key handlers and the animation
    ''' timer set it, but the Enabled check in GetCurrentBitmap takes priority over it.
    ''' </summary>
    Private _state As VisualState = VisualState.Normal
    ''' <summary>
    ''' Tracked separately from _state so that when an animation or a press ends, the control can
    ''' return to Hover when the pointer is still over it instead of Normal.
    ''' </summary>
    Private _mouseInside As Boolean
    ''' <summary>
    ''' Set on a left-button press and cleared on release, so that OnMouseEnter does not overwrite
    ''' the Pressed look while the button is held.
    ''' </summary>
    Private _mouseDown As Boolean

    ' ===== Caption & layout properties =====
    Private _caption As String = "Button"
    ''' <summary>
    ''' Added to the top of the text rectangle. With the defaults, the text starts at y = 3 + (-2) =
    ''' 1.
    ''' </summary>
    Private _textOffsetY As Integer = -2
    Private _imagePaddingLeft As Integer = 6
    Private _imagePaddingRight As Integer = 8
    Private _textPaddingTop As Integer = 3
    Private _textPaddingBottom As Integer = 3
    Private _useAliasedText As Boolean = True
    Private _wordWrap As Boolean = True
    Private _autoSizeHeightToText As Boolean = False
    ''' <summary>
    ''' Interval of each animation step. The click sequence has two frames, so Click arrives two
    ''' ticks after the press animation starts.
    ''' </summary>
    Private _animationDelayMs As Integer = 18

    ''' <summary>
    ''' Edge length of each square frame in the sprite sheet and of every derived bitmap.
    ''' ExtractTile, ApplyMaskToTile, MakeDisabled and the layout code all assume this size.
    ''' </summary>
    Private Const TileSize As Integer = 15

    ' ===== Animation state =====
    Private ReadOnly _animTimer As New Timer()
    ''' <summary>
    ''' Holds frame numbers in the meaning of GetBitmapByFrameIndex, not bitmaps. It starts empty,
    ''' and _animIndex points at the frame currently shown.
    ''' </summary>
    Private _animSequence(-1) As Integer
    Private _animIndex As Integer
    Private _animRaiseClick As Boolean

    ' ===== Resource-driven bitmaps =====
    Private _maskTile As Bitmap
    ''' <summary>
    ''' Each of these is owned by the control, released through SafeDispose before reloading, and
    ''' may be Nothing when the resource could not be read.
    ''' </summary>
    Private _bmpNormal As Bitmap
    Private _bmpHover As Bitmap
    Private _bmpPressedStep As Bitmap
    ' step for animation
    Private _bmpPressedDown As Bitmap
    ' final down

    Private _bmpDisabled As Bitmap

    ' ===== BackColor snapping behavior =====
    Private _snapBackColorToParent As Boolean = True
    ''' <summary>
    ''' Once True, nothing shown here resets it, so parent snapping stops for good after any
    ''' BackColor change that is not made by ApplyParentBackColorIfApplicable.
    ''' </summary>
    Private _userBackColorSet As Boolean = False        ' set when user explicitly sets BackColor
    ''' <summary>
    ''' Only True for the duration of the assignment inside ApplyParentBackColorIfApplicable, so
    ''' OnBackColorChanged can tell a snapped color from a user-set one.
    ''' </summary>
    Private _internalBackColorChange As Boolean = False ' guard to distinguish internal vs. user changes
    ''' <summary>
    ''' Remembers the parent that was subscribed, because Me.Parent already points at the new parent
    ''' by the time OnParentChanged runs.
    ''' </summary>
    Private _hookedParent As Control = Nothing           ' the parent whose BackColorChanged is hooked

    ' ===== Click suppression while pressed/animating =====
    Private _suppressBaseClick As Boolean = False

    ' ===== Public Constructor =====
    Public Sub New()
        ' Turning off StandardClick and StandardDoubleClick stops the base control from raising
        ' Click from raw mouse events. Click comes only from the end of the animation in
        ' AnimTimer_Tick.
        MyBase.New()

        InitializeComponent()

        ' UserPaint with AllPaintingInWmPaint means the background is not erased for us, which is
        ' why OnPaint fills it first. Selectable together with TabStop lets the button take
        ' keyboard focus for Space and Enter.
        SetStyle(ControlStyles.StandardClick Or ControlStyles.StandardDoubleClick, False)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.Selectable, True)
        TabStop = True

        ' Replaces only the default system text color, so a ForeColor set in the designer
        ' afterwards still applies.
        If ForeColor = SystemColors.ControlText Then
            ForeColor = Color.Black
        End If

        ' Swaps in a fixed 9-point font only while the font is still the default one.
        If Font Is Nothing OrElse Font.Equals(DefaultFont) Then
            Font = New Font("Microsoft Sans Serif", 9, FontStyle.Regular, GraphicsUnit.Point)
        End If

        ' Event wiring and bitmap loading happen before MinimumSize is set. The first paint
        ' therefore already has tiles, or has Nothing when the resource is missing.
        _animTimer.Interval = _animationDelayMs
        AddHandler _animTimer.Tick, AddressOf AnimTimer_Tick

        ReloadBitmapsFromResources()

        MinimumSize = New Size(64, 26)
    End Sub

    Private _DrawFocusRect As Boolean = True
    <Category("Appearance")>
    <Description("If True, draws a focus rectangle when focused.")>
    Public Property DrawFocusRect() As Boolean
        Get
            Return _DrawFocusRect
        End Get
        Set(ByVal value As Boolean)
            _DrawFocusRect = value
        End Set
    End Property

    '=== Force builtin bmp bitmap reload after editing the bmp in the resource editor =====
    <Category("Appearance")>
    <Description("Reload the BMP frames from embedded resources (My.Resources.buttons).")>
    Public Sub ReloadBitmapsFromResources()
        ' Always stop animation first
        StopAnyAnimation()

        ' Each field is disposed and set to Nothing through its reference. If the resource load
        ' below fails, every bitmap stays Nothing and OnPaint simply draws no image.
        SafeDispose(_maskTile)
        SafeDispose(_bmpNormal)
        SafeDispose(_bmpHover)
        SafeDispose(_bmpPressedStep)
        SafeDispose(_bmpPressedDown)
        SafeDispose(_bmpDisabled)

        Dim sheetBmp As Bitmap = Nothing
        Try
            ' A failure to read the resource is swallowed and treated the same as a missing
            ' resource.
            sheetBmp = My.Resources.Resources.buttons
        Catch
            sheetBmp = Nothing
        End Try

        If sheetBmp Is Nothing Then
            Invalidate()
            Exit Sub
        End If

        ' Slice into five 15x15 tiles in a fresh Bitmap
        Dim sheet As New Bitmap(sheetBmp)
        ' Tiles are stacked vertically at y = index * 15, so tile 0 is taken from rows 0 to 14 and
        ' tile 4 from rows 60 to 74. The sheet must be at least 15 by 75 pixels to hold all five
        ' tiles.
        Dim tile0 = ExtractTile(sheet, 0) ' White mask
        _maskTile = To32bppArgb(tile0)
        tile0.Dispose()

        Dim tile1 = ExtractTile(sheet, 1) ' Pressed-down look
        Dim tile2 = ExtractTile(sheet, 2) ' Pressed-step look
        Dim tile3 = ExtractTile(sheet, 3) ' Hover
        Dim tile4 = ExtractTile(sheet, 4) ' Normal

        ' The mask must exist before these calls, since every state tile takes its transparency
        ' from the same tile 0.
        _bmpPressedDown = ApplyMaskToTile(tile1, _maskTile)
        _bmpPressedStep = ApplyMaskToTile(tile2, _maskTile)
        _bmpHover = ApplyMaskToTile(tile3, _maskTile)
        _bmpNormal = ApplyMaskToTile(tile4, _maskTile)

        tile1.Dispose() : tile2.Dispose() : tile3.Dispose() : tile4.Dispose()
        sheet.Dispose()
        ' The resource getter returned a fresh bitmap, copied above.
        sheetBmp.Dispose()

        ' Derived from the already-masked normal bitmap, so its transparent pixels stay
        ' transparent in the gray version.
        _bmpDisabled = MakeDisabled(_bmpNormal)

        Invalidate()
    End Sub

    ' ===== Appearance & layout properties =====
    <Category("Appearance")>
    <Description("Text shown to the right of the office icon.")>
    Public Property Caption() As String
        Get
            Return _caption
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as an empty string, so painting and measuring never receive a null
            ' caption.
            _caption = If(value, "")
            If _autoSizeHeightToText Then UpdateHeightToFitText()
            Invalidate()
        End Set
    End Property

    <Category("Appearance")>
    <Description("If True, draws caption with aliased (single-bit) text. If False, anti-aliased.")>
    Public Property UseAliasedText() As Boolean
        Get
            Return _useAliasedText
        End Get
        Set(ByVal value As Boolean)
            _useAliasedText = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance")>
    <Description("If True, the caption will word-wrap onto multiple lines within the control.")>
    Public Property WordWrap() As Boolean
        Get
            Return _wordWrap
        End Get
        Set(ByVal value As Boolean)
            _wordWrap = value
            If _autoSizeHeightToText Then UpdateHeightToFitText()
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Height is only ever increased, because UpdateHeightToFitText assigns Height only when it is
    ''' below the desired value.
    ''' </summary>
    <Category("Layout")>
    <Description("If True, increases Height at runtime to fit wrapped caption lines (never shrinks).")>
    Public Property AutoSizeHeightToText() As Boolean
        Get
            Return _autoSizeHeightToText
        End Get
        Set(ByVal value As Boolean)
            _autoSizeHeightToText = value
            If value Then UpdateHeightToFitText()
            Invalidate()
        End Set
    End Property

    '-------------------------------------------------
    '    Snap BackColor to Parent after Instantiation
    ' ------------------------------------------------

    <Category("Appearance")>
    <Description("If True, and if you have not explicitly set BackColor, the control will snap its BackColor to its parent BackColor.")>
    Public Property SnapBackColorToParent() As Boolean
        Get
            Return _snapBackColorToParent
        End Get
        Set(ByVal value As Boolean)
            _snapBackColorToParent = value
            ' Turning snapping back on applies the parent color right away, unless BackColor was
            ' already set by the user.
            If value Then ApplyParentBackColorIfApplicable()
        End Set
    End Property

    ' Animation timing (ms delay per step/frame)
    <Category("Behavior")>
    <Description("Delay per frame (ms) when playing the click animation (step -> down).")>
    Public Property AnimationDelayMs() As Integer
        Get
            Return _animationDelayMs
        End Get
        Set(ByVal value As Integer)
            ' Values below 1 are raised to 1 because the timer requires a positive interval. The
            ' timer is updated at once, and StartClickAnimation sets it again on each start.
            If value < 1 Then value = 1
            _animationDelayMs = value
            _animTimer.Interval = _animationDelayMs
        End Set
    End Property

    ' Padding controls with layout refresh
    <Category("Layout")>
    Public Property ImagePaddingLeft() As Integer
        Get
            Return _imagePaddingLeft
        End Get
        Set(ByVal value As Integer)
            ' Negative paddings are clamped to 0. Each padding setter re-runs the auto-height
            ' check, since padding changes the text width and therefore the wrapped height.
            _imagePaddingLeft = Math.Max(0, value)
            If _autoSizeHeightToText Then UpdateHeightToFitText()
            Invalidate()
        End Set
    End Property

    <Category("Layout")>
    Public Property ImagePaddingRight() As Integer
        Get
            Return _imagePaddingRight
        End Get
        Set(ByVal value As Integer)
            _imagePaddingRight = Math.Max(0, value)
            If _autoSizeHeightToText Then UpdateHeightToFitText()
            Invalidate()
        End Set
    End Property

    <Category("Layout")>
    Public Property TextPaddingTop() As Integer
        Get
            Return _textPaddingTop
        End Get
        Set(ByVal value As Integer)
            _textPaddingTop = Math.Max(0, value)
            If _autoSizeHeightToText Then UpdateHeightToFitText()
            Invalidate()
        End Set
    End Property

    <Category("Layout")>
    Public Property TextPaddingBottom() As Integer
        Get
            Return _textPaddingBottom
        End Get
        Set(ByVal value As Integer)
            _textPaddingBottom = Math.Max(0, value)
            If _autoSizeHeightToText Then UpdateHeightToFitText()
            Invalidate()
        End Set
    End Property

    ' ===== BackColor change handling (guard user vs internal) =====
    Protected Overrides Sub OnBackColorChanged(e As EventArgs)
        MyBase.OnBackColorChanged(e)
        ' Any change that happens outside the internal guard, including one from the designer or
        ' from code, marks BackColor as user-chosen.
        If Not _internalBackColorChange Then
            _userBackColorSet = True
        End If
        Invalidate()
    End Sub

    ' ===== Parent hookup for BackColor snapping =====
    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)
        Try
            ' Removing from the parent it was added to before adding keeps a single subscription,
            ' also when the same parent is assigned again.
            If _hookedParent IsNot Nothing Then RemoveHandler _hookedParent.BackColorChanged, AddressOf Parent_BackColorChanged
            ' Any failure during unhooking or hooking is ignored, but the parent color is still
            ' applied afterwards.
            If Me.Parent IsNot Nothing Then
                AddHandler Me.Parent.BackColorChanged, AddressOf Parent_BackColorChanged
            End If
            _hookedParent = Me.Parent
        Catch
            ' ignore
        End Try
        ApplyParentBackColorIfApplicable()
    End Sub

    Private Sub Parent_BackColorChanged(sender As Object, e As EventArgs)
        ApplyParentBackColorIfApplicable()
    End Sub

    ''' <summary>
    ''' Snapping requires all three conditions: it is enabled, there is a parent, and BackColor has
    ''' not been set by the user.
    ''' </summary>
    Private Sub ApplyParentBackColorIfApplicable()
        If Not _snapBackColorToParent Then Exit Sub
        If Me.Parent Is Nothing Then Exit Sub
        If _userBackColorSet Then Exit Sub

        _internalBackColorChange = True
        Me.BackColor = Me.Parent.BackColor
        _internalBackColorChange = False
        ' Setting the guard before and clearing it after the assignment is what keeps
        ' OnBackColorChanged from marking this change as a user choice.
        _userBackColorSet = False
    End Sub

    ' ===== Paint =====
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' 0) Background fill
        Using bgBrush As New SolidBrush(BackColor)
            ' The fill is needed because with UserPaint and AllPaintingInWmPaint no background is
            ' painted before OnPaint, and the masked tiles have transparent pixels.
            e.Graphics.FillRectangle(bgBrush, ClientRectangle)
        End Using

        ' We prefer hard pixel edges (no blur, no smoothing)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
        ' Half pixel offset together with nearest-neighbor interpolation keeps the 15x15 tile
        ' edges sharp when it is drawn at its native size.
        e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
        e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor

        ' 1) Draw current image
        Dim currentBmp = GetCurrentBitmap()
        ' The image is vertically centered on the client height. See GetImageRect for the numbers.
        Dim imgRect = GetImageRect()

        If currentBmp IsNot Nothing Then
            e.Graphics.DrawImage(currentBmp, imgRect)
        End If

        ' 2) Compute text rect
        Dim textRect = GetTextRect(imgRect)

        ' 3) Legibility toggle for text smoothing
        e.Graphics.TextRenderingHint = If(_useAliasedText,
                                      Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit,
                                      Drawing.Text.TextRenderingHint.AntiAliasGridFit)

        ' 4) Build StringFormat for wrapping/trimming
        Dim sf As StringFormat = BuildStringFormat()

        ' We'll vertically center the wrapped text in textRect if it's shorter than textRect.Height.
        Dim tr = textRect
        ' Example: with a text rectangle 20 high and a measured height of 14, the offset is (20 -
        ' 14) \ 2 = 3. Text that is as tall as the rectangle or taller keeps its top position and
        ' is not clipped, because of NoClip.
        Dim measuredH = MeasureTextHeight(e.Graphics, _caption, Font, textRect.Width, sf)
        If measuredH > 0 AndAlso measuredH < textRect.Height Then
            Dim centerOffset = (textRect.Height - measuredH) \ 2
            tr = New Rectangle(textRect.X, textRect.Y + centerOffset, textRect.Width, measuredH)
        End If

        ' A disabled button always draws its text in the system gray, whatever ForeColor is.
        Using txtBrush As New SolidBrush(If(Enabled, ForeColor, SystemColors.GrayText))
            e.Graphics.DrawString(_caption, Font, txtBrush, tr, sf)
        End Using
        sf.Dispose()

        ' Focus rectangle
        If DrawFocusRect AndAlso Focused AndAlso ShowFocusCues Then
            Dim fr = ClientRectangle
            fr.Inflate(-2, -2)
            ControlPaint.DrawFocusRectangle(e.Graphics, fr)
        End If
    End Sub

    ''' <summary>
    ''' Both branches trim with EllipsisWord and turn off clipping. Only the word-wrap setting
    ''' differs between them. The caller owns the returned object and must dispose it.
    ''' </summary>
    Private Function BuildStringFormat() As StringFormat
        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Near
        sf.LineAlignment = StringAlignment.Near
        If _wordWrap Then
            sf.Trimming = StringTrimming.EllipsisWord
            sf.FormatFlags = StringFormatFlags.NoClip
        Else
            sf.Trimming = StringTrimming.EllipsisWord
            sf.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
        End If
        Return sf
    End Function

    Private Function MeasureTextHeight(g As Graphics, text As String, f As Font, maxW As Integer, sf As StringFormat) As Integer
        ' A zero height makes OnPaint skip vertical centering and makes UpdateHeightToFitText fall
        ' back to its minimum height.
        If maxW <= 0 Then Return 0
        If String.IsNullOrEmpty(text) Then Return 0

        Dim measured As SizeF

        If _wordWrap Then
            ' With wrapping on, the width limit produces a multi-line height. Without wrapping,
            ' the text is measured as a single unconstrained line.
            measured = g.MeasureString(text, f, maxW, sf)
        Else
            measured = g.MeasureString(text, f)
        End If

        Return CInt(Math.Ceiling(measured.Height))
    End Function

#Region "Layout & assets"
    Private Function GetImageRect() As Rectangle
        Dim clientH As Integer = ClientSize.Height
        Dim x As Integer = _imagePaddingLeft
        ' Example: with a client height of 26, y = (26 - 15) \ 2 = 5. The image keeps its 15x15
        ' size even when the control is shorter than that.
        Dim y As Integer = (clientH - TileSize) \ 2

        Return New Rectangle(x, y, TileSize, TileSize)
    End Function

    Private Function GetTextRect(imgRect As Rectangle) As Rectangle
        ' Example with the defaults in a 100x26 client area: the image right edge is 6 + 15 = 21,
        ' so left = 29, top = 1, width = 100 - 29 - 4 = 67 and height = 26 - 3 - 3 = 20.
        Dim left As Integer = imgRect.Right + _imagePaddingRight
        Dim top As Integer = _textPaddingTop + _textOffsetY
        Dim w As Integer = Math.Max(0, ClientSize.Width - left - 4) ' right margin
        Dim h As Integer = Math.Max(0, ClientSize.Height - _textPaddingTop - _textPaddingBottom)

        Return New Rectangle(left, top, w, h)
    End Function

    ''' <summary>
    ''' Each case falls back to another loaded bitmap when the preferred one is Nothing. The result
    ''' can still be Nothing when nothing was loaded, and OnPaint then skips drawing the image.
    ''' </summary>
    Private Function GetCurrentBitmap() As Bitmap
        If Not Enabled Then Return _bmpDisabled
        Select Case _state
            Case VisualState.Normal : Return _bmpNormal
            Case VisualState.Hover : Return If(_bmpHover, _bmpNormal)
            Case VisualState.Pressed : Return If(_bmpPressedDown, If(_bmpPressedStep, _bmpNormal))
            Case VisualState.Animating
                ' An empty sequence or an index out of range shows the normal look, for instance
                ' right after StopAnyAnimation has cleared the sequence.
                If _animSequence Is Nothing OrElse _animSequence.Length = 0 Then Return _bmpNormal
                If _animIndex < 0 OrElse _animIndex >= _animSequence.Length Then Return _bmpNormal
                Return GetBitmapByFrameIndex(_animSequence(_animIndex))
            Case Else : Return _bmpNormal
        End Select
    End Function

    ''' <summary>
    ''' Frame numbers match the sprite sheet tile indices: 1 is pressed down, 2 is the pressed step,
    ''' 3 is hover and 4 is normal. Any other value shows normal.
    ''' </summary>
    Private Function GetBitmapByFrameIndex(i As Integer) As Bitmap
        Select Case i
            Case 1 : Return If(_bmpPressedDown, If(_bmpPressedStep, _bmpNormal))
            Case 2 : Return If(_bmpPressedStep, If(_bmpPressedDown, _bmpNormal))
            Case 3 : Return If(_bmpHover, _bmpNormal)
            Case 4 : Return _bmpNormal
            Case Else : Return _bmpNormal
        End Select
    End Function
#End Region

#Region "Interaction & animation"
    Protected Overrides Sub OnClick(e As EventArgs)
        ' Blocks Click raised from outside the animation while a press or an animation is in
        ' progress. AnimTimer_Tick clears the flag just before its own OnClick call, so that call
        ' passes through.
        If _suppressBaseClick Then
            Exit Sub
        End If
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        If _suppressBaseClick Then
            Exit Sub
        End If
        MyBase.OnMouseClick(e)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        _mouseInside = True
        If Not Enabled Then Exit Sub
        ' An entry during the animation leaves _state alone. The final tick reads _mouseInside to
        ' choose Hover or Normal.
        If _state = VisualState.Animating Then Exit Sub
        If _mouseDown Then Exit Sub
        _state = VisualState.Hover
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _mouseInside = False
        If Not Enabled Then Exit Sub
        If _state = VisualState.Animating Then Exit Sub
        ' Leaving while the button is held switches the look back to Normal. Returning with the
        ' button still held does not restore Pressed, because OnMouseEnter exits when _mouseDown
        ' is set.
        _state = VisualState.Normal
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If Not Enabled Then Exit Sub
        If e.Button <> MouseButtons.Left Then Exit Sub

        ' Taking focus on press gives the focus rectangle and Space/Enter handling to the clicked
        ' button.
        Focus()
        _mouseDown = True

        ' A new press cancels a running animation, and with it any click that animation was still
        ' going to raise.
        StopAnyAnimation()
        _suppressBaseClick = True
        _state = VisualState.Pressed
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' A release with another button, or while disabled, clears the suppression so later clicks
        ' are not blocked.
        If Not Enabled OrElse e.Button <> MouseButtons.Left Then
            _suppressBaseClick = False
            MyBase.OnMouseUp(e)
            Exit Sub
        End If

        ' The release point decides whether this counts as a click. Releasing outside the bounds
        ' cancels the click without raising anything.
        Dim releaseInside As Boolean = ClientRectangle.Contains(e.Location)
        _mouseDown = False

        If releaseInside Then
            ' The animation starts before the base handler runs, so suppression is already set
            ' while MouseUp listeners execute.
            StartClickAnimation(raiseClickAtEnd:=True)
            MyBase.OnMouseUp(e)
        Else
            _suppressBaseClick = False
            MyBase.OnMouseUp(e)
            _state = If(_mouseInside, VisualState.Hover, VisualState.Normal)
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Only Space and Enter act as a press. SuppressKeyPress stops a KeyPress event from
        ' following for these keys.
        If e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter Then
            e.Handled = True
            e.SuppressKeyPress = True

            StopAnyAnimation()
            _suppressBaseClick = True
            _state = VisualState.Pressed
            Invalidate()
        Else
            MyBase.OnKeyDown(e)
        End If
    End Sub

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        If Not Enabled Then
            MyBase.OnKeyUp(e)
            Exit Sub
        End If

        ' Only a key whose key down showed the pressed look here clicks.
        If (e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter) AndAlso _state = VisualState.Pressed Then
            e.Handled = True
            e.SuppressKeyPress = True
            StartClickAnimation(raiseClickAtEnd:=True)
        Else
            MyBase.OnKeyUp(e)
        End If
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        StopAnyAnimation()
        ' Any running animation is dropped, along with its pending click. Re-enabling returns to
        ' Hover or Normal depending on where the pointer is.
        _state = If(Enabled, If(_mouseInside, VisualState.Hover, VisualState.Normal), VisualState.Disabled)
        Invalidate()
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        ' Setting Height inside UpdateHeightToFitText raises this event again. The second pass
        ' finds Height already at the desired value and stops.
        If _autoSizeHeightToText Then UpdateHeightToFitText()
    End Sub

    Private Sub StartClickAnimation(raiseClickAtEnd As Boolean)
        StopAnyAnimation()
        _suppressBaseClick = True

        ' Frame 2 (pressed step) shows first, and the first tick moves to frame 1 (pressed down).
        ' The second tick runs past the end, restores the resting look and raises Click when
        ' raiseClickAtEnd is set.
        _animSequence = New Integer() {2, 1}
        _animIndex = 0
        _animRaiseClick = raiseClickAtEnd

        _state = VisualState.Animating
        _animTimer.Interval = _animationDelayMs
        _animTimer.Start()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Clears the sequence and the pending click but leaves _state and _suppressBaseClick alone.
    ''' Callers set both right after calling this.
    ''' </summary>
    Private Sub StopAnyAnimation()
        If _animTimer.Enabled Then _animTimer.Stop()
        _animSequence = New Integer(-1) {}
        _animIndex = 0
        _animRaiseClick = False
    End Sub

    Private Sub AnimTimer_Tick(sender As Object, e As EventArgs)
        ' Guards against a tick arriving with no sequence. It restores the resting look and clears
        ' suppression without raising Click.
        If _animSequence Is Nothing OrElse _animSequence.Length = 0 Then
            _animTimer.Stop()
            _state = If(_mouseInside, VisualState.Hover, VisualState.Normal)
            Invalidate()
            _suppressBaseClick = False
            Exit Sub
        End If

        _animIndex += 1
        If _animIndex >= _animSequence.Length Then
            _animTimer.Stop()

            _state = If(_mouseInside, VisualState.Hover, VisualState.Normal)
            Invalidate()

            ' _animRaiseClick is cleared before OnClick is called, so a repeated tick cannot raise
            ' a second Click. Suppression must also be off first, or the OnClick override would
            ' swallow the event.
            If _animRaiseClick Then
                _animRaiseClick = False
                _suppressBaseClick = False
                OnClick(EventArgs.Empty)
            Else
                _suppressBaseClick = False
            End If
        Else
            Invalidate()
        End If
    End Sub
#End Region

    ' ===== Helper functions =====
    Private Sub UpdateHeightToFitText()
        ' Skipped in the designer, so a saved Height is not changed while the form is being
        ' designed.
        If IsDesignTime() Then Exit Sub

        Dim imgRect = GetImageRect()
        Dim textRect = GetTextRect(imgRect)
        If textRect.Width <= 0 Then Exit Sub

        Using g = CreateGraphics()
            Dim sf As StringFormat = BuildStringFormat()
            Dim textHeight = MeasureTextHeight(g, _caption, Font, textRect.Width, sf)
            sf.Dispose()
            ' Example: a measured text height of 30 with the default paddings gives 36, which is
            ' greater than both 21 and the minimum height of 26, so Height grows to 36.
            Dim desired = Math.Max(21, textHeight + _textPaddingTop + _textPaddingBottom)
            desired = Math.Max(desired, MinimumSize.Height)
            If Height < desired Then Height = desired
        End Using
    End Sub

    Private Function IsDesignTime() As Boolean
        ' The LicenseManager check also works inside the constructor, before Site is assigned. The
        ' Site check covers the time after the control has been sited.
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Return True
        If Site IsNot Nothing AndAlso Site.DesignMode Then Return True
        Return False
    End Function

    Private Function ExtractTile(sheet As Bitmap, tileIndex As Integer) As Bitmap
        ' Always copies from column 0. The tile index only selects the row band, so tileIndex 2
        ' reads rows 30 to 44.
        Dim srcRect = New Rectangle(0, tileIndex * TileSize, TileSize, TileSize)
        Dim tile = New Bitmap(TileSize, TileSize, PixelFormat.Format32bppArgb)
        Using g = Graphics.FromImage(tile)
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = PixelOffsetMode.Half
            g.SmoothingMode = SmoothingMode.None
            g.DrawImage(sheet,
            New Rectangle(0, 0, TileSize, TileSize),
            srcRect,
            GraphicsUnit.Pixel)
        End Using
        Return tile
    End Function

    ''' <summary>
    ''' Redrawing onto a new ARGB bitmap fixes the pixel layout as four bytes per pixel, which the
    ''' LockBits loops in ApplyMaskToTile depend on.
    ''' </summary>
    Private Function To32bppArgb(b As Bitmap) As Bitmap
        Dim result As New Bitmap(b.Width, b.Height, PixelFormat.Format32bppArgb)
        Using g = Graphics.FromImage(result)
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = PixelOffsetMode.Half
            g.SmoothingMode = SmoothingMode.None
            g.DrawImage(b, New Rectangle(0, 0, result.Width, result.Height))
        End Using
        Return result
    End Function

    ''' <summary>
    ''' The tile supplies color and the mask supplies alpha. The tile's own alpha is ignored. Only
    ''' the temporary 32-bit copy is disposed here, and the caller still owns the original tile and
    ''' the mask.
    ''' </summary>
    Private Function ApplyMaskToTile(tile As Bitmap, mask32 As Bitmap) As Bitmap
        Dim tile32 = To32bppArgb(tile)
        Dim output As New Bitmap(TileSize, TileSize, PixelFormat.Format32bppArgb)

        Dim r As New Rectangle(0, 0, TileSize, TileSize)
        Dim iData As BitmapData = Nothing
        Dim mData As BitmapData = Nothing
        Dim oData As BitmapData = Nothing

        Try
            iData = tile32.LockBits(r, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            mData = mask32.LockBits(r, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            oData = output.LockBits(r, ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)

            Dim iStride = iData.Stride
            Dim mStride = mData.Stride
            Dim oStride = oData.Stride

            Dim iScan0 = iData.Scan0
            Dim mScan0 = mData.Scan0
            Dim oScan0 = oData.Scan0

            For y = 0 To TileSize - 1
                For x = 0 To TileSize - 1
                    ' Rows are reached through Stride instead of width times 4, because a locked
                    ' row can be longer than its pixels. Within a pixel, bytes are stored in blue,
                    ' green, red, alpha order.
                    Dim iIdx = (y * iStride) + (x * 4)
                    Dim mIdx = (y * mStride) + (x * 4)
                    Dim oIdx = (y * oStride) + (x * 4)

                    Dim mB = Marshal.ReadByte(mScan0, mIdx + 0)
                    Dim mg = Marshal.ReadByte(mScan0, mIdx + 1)
                    Dim mR = Marshal.ReadByte(mScan0, mIdx + 2)

                    Dim iB = Marshal.ReadByte(iScan0, iIdx + 0)
                    Dim ig = Marshal.ReadByte(iScan0, iIdx + 1)
                    Dim iR = Marshal.ReadByte(iScan0, iIdx + 2)

                    ' A mask pixel counts as background only when all three channels are above
                    ' 200. For example, (255, 255, 255) gives alpha 0, while (210, 190, 255) fails
                    ' on green and stays opaque.
                    Dim outAlpha As Byte =
                        If(mR > 200 AndAlso mg > 200 AndAlso mB > 200, 0, 255)

                    Marshal.WriteByte(oScan0, oIdx + 0, iB)
                    Marshal.WriteByte(oScan0, oIdx + 1, ig)
                    Marshal.WriteByte(oScan0, oIdx + 2, iR)
                    Marshal.WriteByte(oScan0, oIdx + 3, outAlpha)
                Next
            Next

        Finally
            ' Unlocking in Finally releases any lock that succeeded, even when a later lock or a
            ' pixel access throws.
            If iData IsNot Nothing Then tile32.UnlockBits(iData)
            If mData IsNot Nothing Then mask32.UnlockBits(mData)
            If oData IsNot Nothing Then output.UnlockBits(oData)
            tile32.Dispose()
        End Try

        Return output
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing source. That is why _bmpDisabled is Nothing whenever the
    ''' normal bitmap failed to load.
    ''' </summary>
    Private Function MakeDisabled(src As Bitmap) As Bitmap
        If src Is Nothing Then Return Nothing

        Dim dest As New Bitmap(TileSize, TileSize, PixelFormat.Format32bppArgb)
        Using g = Graphics.FromImage(dest)
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = PixelOffsetMode.Half
            g.SmoothingMode = SmoothingMode.None
            ' Drawing at 0,0 copies the source at its own size onto a transparent 15x15 canvas
            ' before the pixels are recolored in place.
            g.DrawImage(src, 0, 0)
        End Using

        Dim r As New Rectangle(0, 0, TileSize, TileSize)
        Dim d As BitmapData = Nothing
        Try
            d = dest.LockBits(r, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
            Dim stride = d.Stride
            Dim scan0 = d.Scan0

            For y = 0 To TileSize - 1
                For x = 0 To TileSize - 1
                    Dim idx = (y * stride) + (x * 4)

                    Dim b As Integer = Marshal.ReadByte(scan0, idx + 0)
                    Dim g2 As Integer = Marshal.ReadByte(scan0, idx + 1)
                    Dim r2 As Integer = Marshal.ReadByte(scan0, idx + 2)
                    Dim a As Integer = Marshal.ReadByte(scan0, idx + 3)

                    ' Transparent pixels are left as they are, so the masked background stays
                    ' clear in the disabled look.
                    If a = 0 Then Continue For

                    ' Weighted luma, then darkened to three quarters. Example: R 200, G 100, B 50
                    ' gives (6000 + 5900 + 550) \ 100 = 124, and CInt(124 * 0.75) = 93 is written
                    ' to all three color channels.
                    Dim luma As Integer = (r2 * 30 + g2 * 59 + b * 11) \ 100
                    luma = Math.Max(0, Math.Min(255, luma))
                    luma = CInt(luma * 0.75)

                    Marshal.WriteByte(scan0, idx + 0, CByte(luma))
                    Marshal.WriteByte(scan0, idx + 1, CByte(luma))
                    Marshal.WriteByte(scan0, idx + 2, CByte(luma))
                    Marshal.WriteByte(scan0, idx + 3, CByte(Math.Min(255, a)))
                Next
            Next
        Finally
            If d IsNot Nothing Then dest.UnlockBits(d)
        End Try

        Return dest
    End Function

    ''' <summary>
    ''' Takes the field by reference, so the caller's field becomes Nothing even when Dispose
    ''' throws. Any exception from Dispose is swallowed.
    ''' </summary>
    Private Sub SafeDispose(Of T As Class)(ByRef obj As T)
        Try
            Dim d = TryCast(obj, IDisposable)
            If d IsNot Nothing Then d.Dispose()
        Catch
            ' ignore
        Finally
            obj = Nothing
        End Try
    End Sub

End Class
