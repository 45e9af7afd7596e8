' Draws a custom checkbox whose box comes from metafile frames packed in embedded resources,
' animates between checked states on a timer, and plays WAV sounds on user toggles. The
' constructor splits the resource bytes into separate metafiles at a four-byte marker and loads
' the sound bytes. Mouse and key handlers move `_state` through Hover and Pressed and call
' `ToggleFromUser`, which goes through `SetChecked` to `StartCheckAnimation`. Timer ticks step
' `_animationIndex` until `FinishAnimation` commits `_checked` and raises `CheckedChanged`.
' `OnPaint` picks the frame from that shared state and places the caption after a fixed-width
' image slot. Sounds go first to a `FrontierSoundHub` type found by reflection, otherwise to
' `WinmmSound`, which frees its unmanaged copy on a background thread after an estimated play
' time.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.IO
Imports System.Threading

<DesignerCategory("Code")>
<ToolboxItem(True)>
<ToolboxBitmap(GetType(FrontierCheckboxControl), "FrontierCheckboxControl.bmp")>
<DefaultEvent("CheckedChanged")>
Public Class FrontierCheckboxControl
    Inherits UserControl

#Region "Enums"

    ''' <summary>
    ''' Animating blocks all mouse and key input and keeps Hover from being shown. Pressed is the
    ''' state `OnKeyUp` checks before it toggles. Disabled is assigned only in `OnEnabledChanged`.
    ''' </summary>
    Private Enum VisualState
        Normal = 0
        Hover = 1
        Pressed = 2
        Animating = 3
        Disabled = 4
    End Enum

#End Region

#Region "Fields"

    ''' <summary>
    ''' Added to the centered metafile position in `GetMetafileDrawRect`, so checked frames sit 2 px
    ''' right and 1 px up. The offset is not applied when `FixedImageSize` stretches the frame into
    ''' its slot.
    ''' </summary>
    Private _checkedVisualOffset As New Point(2, -1)
    Private _uncheckedVisualOffset As Point = Point.Empty

    Private _state As VisualState = VisualState.Normal
    Private _mouseInside As Boolean = False
    Private _mouseDown As Boolean = False
    Private _checked As Boolean = False
    ''' <summary>
    ''' Value the running animation is heading toward. `_checked` keeps the old value until
    ''' `FinishAnimation` copies this across, so `Checked` reads the old state while frames are
    ''' playing.
    ''' </summary>
    Private _targetChecked As Boolean = False

    Private _caption As String = "CheckBox"

    ''' <summary>
    ''' The frames are cut from resource chunks by `ReloadWmfsFromResources`, and
    ''' `GetCurrentMetafile` falls back between them when some are missing.
    ''' </summary>
    Private _mfUncheckedBlank As Metafile
    Private _mfCheckFrame0 As Metafile
    Private _mfCheckFrame1 As Metafile

    ''' <summary>
    ''' Each stream backs the metafile of the same name. `LoadMetafileFromBytes` fills it through
    ''' ByRef, and the reload and cleanup code dispose each metafile before its stream.
    ''' </summary>
    Private _streamUncheckedBlank As MemoryStream
    Private _streamCheckFrame0 As MemoryStream
    Private _streamCheckFrame1 As MemoryStream

    ''' <summary>
    ''' Kept as an empty array rather than Nothing when idle. `BuildFrameArray` replaces it at the
    ''' start of each animation with up to two frames.
    ''' </summary>
    Private _animationFrames() As Metafile = {}
    Private _animationIndex As Integer = 0
    ''' <summary>
    ''' A Forms timer raises Tick on the UI thread, so `AnimTimer_Tick` can change state and call
    ''' `Invalidate` directly.
    ''' </summary>
    Private ReadOnly _animTimer As New System.Windows.Forms.Timer()
    Private _animationDelayMs As Integer = 80

    ''' <summary>
    ''' Raw WAV file images, passed unchanged to `PlayUiSound`. A Nothing or empty array makes that
    ''' sound silent.
    ''' </summary>
    Private _wavChecked() As Byte
    Private _wavUnchecked() As Byte

    Private _soundsEnabled As Boolean = True

    ' Optional mode: if True, setting Checked in code still plays the UI sound.
    ' Default False keeps normal .NET behavior.
    Private _playSoundOnProgrammaticChange As Boolean = False

    ' Visual options
    Private _useAliasedText As Boolean = True

    ' Layout / padding
    Private _imagePaddingLeft As Integer = 4
    Private _imagePaddingRight As Integer = 6
    Private _textPaddingTop As Integer = 2
    Private _textPaddingBottom As Integer = 2

    ' Optional fixed WMF drawing size.
    Private _fixedImageSize As Size = Size.Empty

    ' Text / growth options
    Private _wordWrap As Boolean = False
    Private _autoSizeHeightToText As Boolean = False

    ''' <summary>
    ''' `_userBackColorSet` latches True on any BackColor change that is not wrapped in
    ''' `_internalBackColorChange`. Once it is True, `ApplyParentBackColorIfApplicable` stops
    ''' snapping for good.
    ''' </summary>
    Private _snapBackColorToParent As Boolean = True
    Private _userBackColorSet As Boolean = False
    Private _internalBackColorChange As Boolean = False
    ''' <summary>The parent whose BackColorChanged is hooked, so a move unhooks it.</summary>
    Private _hookedParent As Control = Nothing

#End Region

#Region "Events"

    Public Event CheckedChanged As EventHandler

#End Region

#Region "Constructor"

    ''' <summary>
    ''' UserPaint, AllPaintingInWmPaint and OptimizedDoubleBuffer leave all drawing to `OnPaint` in
    ''' a buffered pass. ResizeRedraw repaints on every size change, and Selectable lets the `Focus`
    ''' call in `OnMouseDown` take effect.
    ''' </summary>
    Public Sub New()
        SetStyle(
            ControlStyles.AllPaintingInWmPaint Or
            ControlStyles.OptimizedDoubleBuffer Or
            ControlStyles.ResizeRedraw Or
            ControlStyles.Selectable Or
            ControlStyles.UserPaint,
            True
        )

        TabStop = True
        Cursor = Cursors.Hand

        ' Replaces the color and font only while they still equal the ambient defaults, so values
        ' a container has already changed are kept.
        If ForeColor = SystemColors.ControlText Then ForeColor = Color.Black
        If Font Is Nothing OrElse Font.Equals(DefaultFont) Then
            Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular, GraphicsUnit.Point)
        End If

        ' The handle does not exist yet, so `UpdatePreferredSize` measures the caption with its
        ' 80x16 fallback. It must run after the metafiles load, because the image slot size comes
        ' from them.
        _animTimer.Interval = _animationDelayMs
        AddHandler _animTimer.Tick, AddressOf AnimTimer_Tick

        ReloadWmfsFromResources()
        ReloadWavsFromResources()
        UpdatePreferredSize()
    End Sub

#End Region

#Region "Public UI Properties"

    <Category("Appearance")>
    <Description("Text shown to the right of the checkbox WMF.")>
    Public Property Caption As String
        Get
            Return _caption
        End Get
        Set(value As String)
            ' Nothing becomes an empty string, so measuring and drawing never receive a null
            ' caption. `UpdatePreferredSize` may then change Width and Height.
            _caption = If(value, "")
            UpdatePreferredSize()
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Routes Text to the caption, so designer or code writes to Text go through the same resize
    ''' and repaint.
    ''' </summary>
    Public Overrides Property Text As String
        Get
            Return _caption
        End Get
        Set(value As String)
            Caption = value
        End Set
    End Property

    <Category("Behavior")>
    <Description("Checked state of the Frontier Bob checkbox.")>
    Public Property Checked As Boolean
        Get
            Return _checked
        End Get
        Set(value As Boolean)
            ' By default, programmatic assignment stays normal:
            ' no UI sound unless PlaySoundOnProgrammaticChange is enabled.
            SetChecked(value, _playSoundOnProgrammaticChange, True)
        End Set
    End Property

    <Category("Behavior")>
    <Description("If True, setting Checked in code will also play the checked/unchecked sound.")>
    Public Property PlaySoundOnProgrammaticChange As Boolean
        Get
            Return _playSoundOnProgrammaticChange
        End Get
        Set(value As Boolean)
            _playSoundOnProgrammaticChange = value
        End Set
    End Property

    <Category("Behavior")>
    <Description("Delay per checkbox animation frame in milliseconds.")>
    Public Property AnimationDelayMs As Integer
        Get
            Return _animationDelayMs
        End Get
        Set(value As Integer)
            ' Values below 1 are clamped to 1, because a timer interval must be positive. The
            ' value is also pushed into the timer at once, so it changes the speed of an animation
            ' that is already running.
            If value < 1 Then value = 1
            _animationDelayMs = value
            _animTimer.Interval = _animationDelayMs
        End Set
    End Property

    <Category("Sound")>
    <Description("Enable or disable checkbox UI sounds.")>
    Public Property SoundsEnabled As Boolean
        Get
            Return _soundsEnabled
        End Get
        Set(value As Boolean)
            _soundsEnabled = value
        End Set
    End Property

    <Category("Appearance")>
    <Description("If empty, uses the natural WMF size. Otherwise forces the checkbox image to this size.")>
    Public Property FixedImageSize As Size
        Get
            Return _fixedImageSize
        End Get
        Set(value As Size)
            ' Negative parts are clamped to zero. A size with either dimension zero counts as
            ' unset in `GetImagePreferredSize` and `GetMetafileDrawRect`, so the natural frame
            ' size is used.
            If value.Width < 0 Then value.Width = 0
            If value.Height < 0 Then value.Height = 0

            _fixedImageSize = value
            UpdatePreferredSize()
            Invalidate()
        End Set
    End Property

    <Category("Appearance")>
    <Description("If True, draws caption with aliased single-bit text. If False, anti-aliased.")>
    Public Property UseAliasedText As Boolean
        Get
            Return _useAliasedText
        End Get
        Set(value As Boolean)
            _useAliasedText = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance")>
    <Description("If True, and if BackColor was not explicitly set, the control snaps to parent BackColor or FrontierRgnwndControl.BalloonBackColor.")>
    Public Property SnapBackColorToParent As Boolean
        Get
            Return _snapBackColorToParent
        End Get
        Set(value As Boolean)
            _snapBackColorToParent = value
            ' Turning the option on reapplies the parent color at once. Turning it off leaves the
            ' current BackColor in place.
            If value Then ApplyParentBackColorIfApplicable()
        End Set
    End Property

    <Category("Layout")>
    Public Property ImagePaddingLeft As Integer
        Get
            Return _imagePaddingLeft
        End Get
        Set(value As Integer)
            ' Negative paddings are clamped to 0. The same rule applies to the other three padding
            ' setters below.
            _imagePaddingLeft = Math.Max(0, value)
            UpdatePreferredSize()
            Invalidate()
        End Set
    End Property

    <Category("Layout")>
    Public Property ImagePaddingRight As Integer
        Get
            Return _imagePaddingRight
        End Get
        Set(value As Integer)
            _imagePaddingRight = Math.Max(0, value)
            UpdatePreferredSize()
            Invalidate()
        End Set
    End Property

    <Category("Layout")>
    Public Property TextPaddingTop As Integer
        Get
            Return _textPaddingTop
        End Get
        Set(value As Integer)
            _textPaddingTop = Math.Max(0, value)
            UpdatePreferredSize()
            Invalidate()
        End Set
    End Property

    <Category("Layout")>
    Public Property TextPaddingBottom As Integer
        Get
            Return _textPaddingBottom
        End Get
        Set(value As Integer)
            _textPaddingBottom = Math.Max(0, value)
            UpdatePreferredSize()
            Invalidate()
        End Set
    End Property

    <Category("Appearance")>
    <Description("If True, caption wraps onto multiple lines.")>
    Public Property WordWrap As Boolean
        Get
            Return _wordWrap
        End Get
        Set(value As Boolean)
            _wordWrap = value
            ' Height is re-evaluated only when auto height is on, and `UpdateHeightToFitText` only
            ' ever grows it.
            If _autoSizeHeightToText Then UpdateHeightToFitText()
            Invalidate()
        End Set
    End Property

    <Category("Layout")>
    <Description("If True, increases Height at runtime to fit wrapped caption lines. Never shrinks.")>
    Public Property AutoSizeHeightToText As Boolean
        Get
            Return _autoSizeHeightToText
        End Get
        Set(value As Boolean)
            _autoSizeHeightToText = value
            If value Then UpdateHeightToFitText()
            Invalidate()
        End Set
    End Property

#End Region

#Region "Public Loader Methods"

    <Category("WMF Frames")>
    <Description("Reload checkbox WMF chunks from embedded resources frame_012 and frame_013.")>
    Public Sub ReloadWmfsFromResources()
        ' The animation is stopped first, so no frame array still refers to metafiles that are
        ' about to be disposed.
        StopAnimation()

        SafeDispose(_mfUncheckedBlank)
        SafeDispose(_mfCheckFrame0)
        SafeDispose(_mfCheckFrame1)

        SafeDispose(_streamUncheckedBlank)
        SafeDispose(_streamCheckFrame0)
        SafeDispose(_streamCheckFrame1)

        ' Either resource may be a byte array or an unmanaged stream. `GetResourceBytes` turns
        ' both into bytes, or gives Nothing.
        Dim bytes012 = GetResourceBytes(My.Resources.frame_012)
        Dim bytes013 = GetResourceBytes(My.Resources.frame_013)

        Dim chunks012 = SplitPlaceableWmfChunks(bytes012)
        Dim chunks013 = SplitPlaceableWmfChunks(bytes013)

        ' From frame_013:
        ' first chunk = blank unchecked body
        If chunks013 IsNot Nothing AndAlso chunks013.Count > 0 Then
            ' A missing chunk leaves its field as Nothing. `GetCurrentMetafile` then falls back to
            ' another frame, and `OnPaint` draws the fallback box if all three are Nothing.
            _mfUncheckedBlank = LoadMetafileFromBytes(chunks013(0), _streamUncheckedBlank)
        End If

        ' From frame_012:
        ' first chunk = checked head
        ' second chunk = checked bottom
        If chunks012 IsNot Nothing AndAlso chunks012.Count > 0 Then
            _mfCheckFrame0 = LoadMetafileFromBytes(chunks012(0), _streamCheckFrame0)
        End If

        If chunks012 IsNot Nothing AndAlso chunks012.Count > 1 Then
            _mfCheckFrame1 = LoadMetafileFromBytes(chunks012(1), _streamCheckFrame1)
        End If

        ' Layout is recomputed because the image slot is the largest of the newly loaded frame
        ' sizes.
        UpdatePreferredSize()
        Invalidate()
    End Sub

    <Category("Sound")>
    <Description("Reload checkbox WAVs from embedded resources.")>
    Public Sub ReloadWavsFromResources()
        _wavChecked = GetResourceBytes(My.Resources.sound_012)
        _wavUnchecked = GetResourceBytes(My.Resources.sound_012)
    End Sub

    ''' <summary>
    ''' Both sounds are cleared first. A missing or unreadable path therefore leaves that sound as
    ''' Nothing, which `PlayUiSound` skips without an error.
    ''' </summary>
    Public Sub LoadSoundsFromFiles(checkedSoundPath As String, uncheckedSoundPath As String)
        _wavChecked = Nothing
        _wavUnchecked = Nothing

        Try
            If File.Exists(checkedSoundPath) Then _wavChecked = File.ReadAllBytes(checkedSoundPath)
        Catch
            _wavChecked = Nothing
        End Try

        Try
            If File.Exists(uncheckedSoundPath) Then _wavUnchecked = File.ReadAllBytes(uncheckedSoundPath)
        Catch
            _wavUnchecked = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Stops the timer, detaches its handler and disposes it, then releases the metafiles and their
    ''' streams. Any exception is swallowed so teardown runs to the end.
    ''' </summary>
    Friend Sub CleanupManaged()
        Try
            StopAnimation()
            RemoveHandler _animTimer.Tick, AddressOf AnimTimer_Tick
            _animTimer.Dispose()

            SafeDispose(_mfUncheckedBlank)
            SafeDispose(_mfCheckFrame0)
            SafeDispose(_mfCheckFrame1)

            SafeDispose(_streamUncheckedBlank)
            SafeDispose(_streamCheckFrame0)
            SafeDispose(_streamCheckFrame1)
        Catch
        End Try
    End Sub

#End Region

#Region "Lifecycle"

    ''' <summary>
    ''' `Handle` exists from this point, which `TryEnsureFrontierSoundHub` passes to the hub's
    ''' Ensure method. Failures are swallowed, so a project without the hub type behaves the same as
    ''' before.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)

        ' Make sure the shared sound owner exists as soon as this checkbox is live.
        Try
            TryEnsureFrontierSoundHub()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Any BackColor change not flagged as internal is treated as the user's choice, which switches
    ''' off parent snapping.
    ''' </summary>
    Protected Overrides Sub OnBackColorChanged(e As EventArgs)
        MyBase.OnBackColorChanged(e)
        If Not _internalBackColorChange Then
            _userBackColorSet = True
        End If
        Invalidate()
    End Sub

    ''' <summary>
    ''' Reparenting moves the BackColorChanged subscription to the new parent and applies its color.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)
        AddRemoveParentHandlers()
        ApplyParentBackColorIfApplicable()
    End Sub

    Private Sub AddRemoveParentHandlers()
        Try
            ' Removing from the parent it was added to before adding keeps at most one
            ' subscription, on the current parent only.
            If _hookedParent IsNot Nothing Then RemoveHandler _hookedParent.BackColorChanged, AddressOf Parent_BackColorChanged
        Catch
        End Try

        Try
            If Parent IsNot Nothing Then AddHandler Parent.BackColorChanged, AddressOf Parent_BackColorChanged
            ' Updated even when Parent is Nothing, which clears the reference after the control is
            ' removed.
            _hookedParent = Parent
        Catch
        End Try
    End Sub

    Private Sub Parent_BackColorChanged(sender As Object, e As EventArgs)
        ApplyParentBackColorIfApplicable()
    End Sub

    ''' <summary>
    ''' Guards run in order: snapping is off, there is no parent, or the user has set a color. A
    ''' Panel parent donates its BackColor. A parent whose type name matches FrontierRgnwndControl,
    ''' ignoring case, donates its Color-typed BalloonBackColor. Any other parent leaves BackColor
    ''' unchanged.
    ''' </summary>
    Private Sub ApplyParentBackColorIfApplicable()
        If Not _snapBackColorToParent Then Exit Sub
        If Parent Is Nothing Then Exit Sub
        If _userBackColorSet Then Exit Sub

        Dim panel = TryCast(Parent, Panel)
        If panel IsNot Nothing Then
            ' The flag brackets the assignment, so `OnBackColorChanged` does not mistake this
            ' change for a user setting.
            _internalBackColorChange = True
            BackColor = panel.BackColor
            _internalBackColorChange = False
            _userBackColorSet = False
            Exit Sub
        End If

        Try
            Dim t = Parent.GetType()
            ' The parent type is matched by name and read through reflection, so this control
            ' compiles without a reference to that type. Reflection errors are swallowed.
            If String.Equals(t.Name, "FrontierRgnwndControl", StringComparison.OrdinalIgnoreCase) Then
                Dim p = t.GetProperty("BalloonBackColor")
                If p IsNot Nothing AndAlso p.PropertyType Is GetType(Color) Then
                    Dim v = p.GetValue(Parent, Nothing)
                    Dim c As Color = CType(v, Color)
                    _internalBackColorChange = True
                    BackColor = c
                    _internalBackColorChange = False
                    _userBackColorSet = False
                    Exit Sub
                End If
            End If
        Catch
        End Try
    End Sub

#End Region

#Region "Painting"

    ''' <summary>
    ''' With a fixed image size, the frame is stretched to fill the slot. Otherwise it is drawn at
    ''' its natural size, centered, then shifted by the visual offset. Example: slot (4,0,20,20) and
    ''' a checked 13x13 frame give x=4+(7\2)+2=9 and y=0+3-1=2, so the frame is drawn at
    ''' (9,2,13,13).
    ''' </summary>
    Private Function GetMetafileDrawRect(mf As Metafile, slotRect As Rectangle) As Rectangle
        If mf Is Nothing Then Return slotRect

        Dim mfSize = mf.Size
        If mfSize.Width <= 0 OrElse mfSize.Height <= 0 Then Return slotRect

        If Not _fixedImageSize.IsEmpty AndAlso _fixedImageSize.Width > 0 AndAlso _fixedImageSize.Height > 0 Then
            Return slotRect
        End If

        ' Without a fixed size, the slot is the maximum of all loaded frame sizes and at least 16,
        ' so these centering terms do not go negative.
        Dim x = slotRect.Left + ((slotRect.Width - mfSize.Width) \ 2)
        Dim y = slotRect.Top + ((slotRect.Height - mfSize.Height) \ 2)

        Dim off = GetVisualOffsetForMetafile(mf)
        x += off.X
        y += off.Y

        Return New Rectangle(x, y, mfSize.Width, mfSize.Height)
    End Function

    ''' <summary>
    ''' Frames are matched by reference against the three loaded metafiles. Any other metafile gets
    ''' the checked offset while the control is checked, heading to checked, or animating.
    ''' </summary>
    Private Function GetVisualOffsetForMetafile(mf As Metafile) As Point
        If mf Is Nothing Then Return Point.Empty

        If ReferenceEquals(mf, _mfUncheckedBlank) Then Return _uncheckedVisualOffset
        If ReferenceEquals(mf, _mfCheckFrame0) OrElse ReferenceEquals(mf, _mfCheckFrame1) Then Return _checkedVisualOffset

        If _checked OrElse _targetChecked OrElse _state = VisualState.Animating Then
            Return _checkedVisualOffset
        End If

        Return _uncheckedVisualOffset
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' The whole client area is filled with BackColor before the frame is drawn, so each
        ' animation frame starts from the same background.
        Using bg As New SolidBrush(BackColor)
            e.Graphics.FillRectangle(bg, ClientRectangle)
        End Using

        Dim mf = GetCurrentMetafile()
        Dim imgRect = GetImageRect(mf)
        ' The slot comes from the preferred image size, and `drawRect` is where the current frame
        ' actually goes inside it.
        Dim drawRect = GetMetafileDrawRect(mf, imgRect)

        If mf IsNot Nothing Then
            e.Graphics.DrawImage(mf, drawRect)
        Else
            DrawFallbackCheckbox(e.Graphics, imgRect)
        End If

        ' The text area depends on the padding and the preferred slot width, not on the frame
        ' being drawn, so the caption does not shift during animation.
        Dim textRect = GetTextRect(imgRect)
        If textRect.Width > 0 AndAlso textRect.Height > 0 Then
            e.Graphics.TextRenderingHint =
                If(_useAliasedText, TextRenderingHint.SingleBitPerPixelGridFit, TextRenderingHint.AntiAliasGridFit)

            Dim sf = BuildStringFormat()

            Dim textToDraw = textRect
            ' When the measured text is shorter than the area, it is centered vertically. Example:
            ' area height 20 and measured 14 give an offset of 3, so the text is drawn at Y+3 with
            ' height 14. A zero or taller measurement draws from the top of the full area.
            Dim measuredHeight = MeasureTextHeight(e.Graphics, _caption, Font, textRect.Width, sf)
            If measuredHeight > 0 AndAlso measuredHeight < textRect.Height Then
                Dim centerOffset = (textRect.Height - measuredHeight) \ 2
                textToDraw = New Rectangle(textRect.X, textRect.Y + centerOffset, textRect.Width, measuredHeight)
            End If

            ' While disabled, the caption is drawn in GrayText no matter what ForeColor is.
            Using txt As New SolidBrush(If(Enabled, ForeColor, SystemColors.GrayText))
                e.Graphics.DrawString(_caption, Font, txt, textToDraw, sf)
            End Using

            ' `BuildStringFormat` returns a new object each call, so it is disposed here after
            ' drawing.
            sf.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' During animation, the current index selects the frame. Otherwise a checked control prefers
    ''' frame1, then frame0, then the blank frame, and an unchecked one prefers the blank frame,
    ''' then frame0, then frame1. Nothing is returned only when no frame loaded.
    ''' </summary>
    Private Function GetCurrentMetafile() As Metafile
        If _state = VisualState.Animating Then
            If _animationFrames IsNot Nothing AndAlso _animationFrames.Length > 0 AndAlso _animationIndex >= 0 AndAlso _animationIndex < _animationFrames.Length Then
                Return _animationFrames(_animationIndex)
            End If
        End If

        If _checked Then Return If(_mfCheckFrame1, If(_mfCheckFrame0, _mfUncheckedBlank))
        Return If(_mfUncheckedBlank, If(_mfCheckFrame0, _mfCheckFrame1))
    End Function

    ''' <summary>
    ''' A fixed size with both dimensions positive wins. Otherwise the result is the largest width
    ''' and height over all loaded frames, floored at 16. Example: a 13x13 blank frame and an 18x14
    ''' checked frame give 18x16.
    ''' </summary>
    Private Function GetImagePreferredSize(mf As Metafile) As Size
        If Not _fixedImageSize.IsEmpty AndAlso _fixedImageSize.Width > 0 AndAlso _fixedImageSize.Height > 0 Then
            Return _fixedImageSize
        End If

        Dim w As Integer = 16
        Dim h As Integer = 16

        If _mfUncheckedBlank IsNot Nothing Then
            w = Math.Max(w, _mfUncheckedBlank.Size.Width)
            h = Math.Max(h, _mfUncheckedBlank.Size.Height)
        End If

        If _mfCheckFrame0 IsNot Nothing Then
            w = Math.Max(w, _mfCheckFrame0.Size.Width)
            h = Math.Max(h, _mfCheckFrame0.Size.Height)
        End If

        If _mfCheckFrame1 IsNot Nothing Then
            w = Math.Max(w, _mfCheckFrame1.Size.Width)
            h = Math.Max(h, _mfCheckFrame1.Size.Height)
        End If

        Return New Size(w, h)
    End Function

    Private Function GetImageRect(mf As Metafile) As Rectangle
        Dim imagePreferred = GetImagePreferredSize(mf)

        Dim x As Integer = _imagePaddingLeft
        ' The image is vertically centered in the client area and clamped to 0 when it is taller
        ' than the control, so it is cut at the bottom rather than the top.
        Dim y As Integer = (ClientSize.Height - imagePreferred.Height) \ 2
        If y < 0 Then y = 0

        Return New Rectangle(x, y, imagePreferred.Width, imagePreferred.Height)
    End Function

    ''' <summary>
    ''' Example: left padding 4, slot width 16, right padding 6 and client width 100 give left=26
    ''' and width=100-26-4=70. Height is the client height minus both text paddings, floored at 0.
    ''' </summary>
    Private Function GetTextRect(imgRect As Rectangle) As Rectangle
        Dim thumb = GetImagePreferredSize(Nothing)

        Dim textLeft = _imagePaddingLeft + thumb.Width + _imagePaddingRight
        Dim textTop = _textPaddingTop
        Dim textWidth = Math.Max(0, ClientSize.Width - textLeft - 4)
        Dim textHeight = Math.Max(0, ClientSize.Height - _textPaddingTop - _textPaddingBottom)

        Return New Rectangle(textLeft, textTop, textWidth, textHeight)
    End Function

    ''' <summary>
    ''' Used only when no metafile is loaded. It draws a white box with an outline and, while
    ''' checked, a two-segment tick. Its inset coordinates assume a box of roughly 16 px or more.
    ''' </summary>
    Private Sub DrawFallbackCheckbox(g As Graphics, rect As Rectangle)
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Exit Sub

        Using bg As New SolidBrush(Color.White)
            g.FillRectangle(bg, rect)
        End Using

        Using box As New Pen(If(Enabled, Color.Black, SystemColors.GrayText))
            g.DrawRectangle(box, rect)
        End Using

        If _checked Then
            Using tickPen As New Pen(If(Enabled, Color.Black, SystemColors.GrayText), 2)
                g.DrawLine(tickPen, rect.Left + 3, rect.Top + rect.Height \ 2, rect.Left + 6, rect.Bottom - 4)
                g.DrawLine(tickPen, rect.Left + 6, rect.Bottom - 4, rect.Right - 3, rect.Top + 3)
            End Using
        End If
    End Sub

#End Region

#Region "Mouse / Keyboard"

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        ' `_mouseInside` is tracked even while disabled, so `OnEnabledChanged` can restore Hover
        ' when the control is re-enabled under the cursor.
        _mouseInside = True
        If Not Enabled Then Exit Sub
        If _mouseDown Then Exit Sub
        If _state = VisualState.Animating Then Exit Sub

        _state = VisualState.Hover
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' Leaving also clears the Pressed look. The later mouse-up still toggles only if it lands
        ' inside the client area.
        _mouseInside = False
        If Not Enabled Then Exit Sub
        If _state = VisualState.Animating Then Exit Sub

        _state = VisualState.Normal
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If Not Enabled Then Exit Sub
        If e.Button <> MouseButtons.Left Then Exit Sub
        If _state = VisualState.Animating Then Exit Sub

        ' Takes focus so that a later Space or Enter reaches `OnKeyDown` on this control.
        Focus()
        _mouseDown = True
        _state = VisualState.Pressed
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Not Enabled Then Exit Sub
        If e.Button <> MouseButtons.Left Then Exit Sub

        ' The decision depends only on where the button is released and whether an animation is
        ' running. Releasing outside the control cancels the click and restores Hover or Normal.
        Dim clickInside = ClientRectangle.Contains(e.Location)
        _mouseDown = False

        If clickInside AndAlso _state <> VisualState.Animating Then
            ToggleFromUser()
        Else
            If _state = VisualState.Animating Then Exit Sub
            _state = If(_mouseInside, VisualState.Hover, VisualState.Normal)
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Space and Enter show the pressed look. SuppressKeyPress keeps these keys from also raising
    ''' KeyPress. Auto-repeat only sets Pressed again.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If Not Enabled Then Exit Sub
        If _state = VisualState.Animating Then Exit Sub

        If e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter Then
            e.Handled = True
            e.SuppressKeyPress = True
            _state = VisualState.Pressed
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        If Not Enabled Then
            MyBase.OnKeyUp(e)
            Exit Sub
        End If

        ' Key releases during an animation are swallowed, so a held key cannot queue another
        ' toggle.
        If _state = VisualState.Animating Then
            e.Handled = True
            e.SuppressKeyPress = True
            Exit Sub
        End If

        ' Only a key whose key down showed the pressed look here toggles.
        If (e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter) AndAlso _state = VisualState.Pressed Then
            e.Handled = True
            e.SuppressKeyPress = True
            ToggleFromUser()
        Else
            ' Keys not used here, including Space or Enter that did not first show the pressed
            ' look, go to the base class as usual.
            MyBase.OnKeyUp(e)
        End If
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' Cancelling the animation does not commit `_targetChecked`. `_checked` keeps its old
        ' value, and no `CheckedChanged` is raised for the cancelled toggle.
        StopAnimation()
        _mouseDown = False
        _state = If(Enabled, If(_mouseInside, VisualState.Hover, VisualState.Normal), VisualState.Disabled)
        Invalidate()
    End Sub

#End Region

#Region "Toggle + Animation"

    ''' <summary>
    ''' User toggles play the sound and animate, unlike the `Checked` setter.
    ''' </summary>
    Private Sub ToggleFromUser()
        SetChecked(Not _checked, True, False)
    End Sub

    Private Sub SetChecked(value As Boolean, playSound As Boolean, skipAnimation As Boolean)
        ' An equal value is ignored only when idle. During an animation, any call restarts or
        ' cancels it. For example, setting Checked to False in code while animating toward True
        ' stops the animation, keeps False, and still raises `CheckedChanged`.
        If _checked = value AndAlso _state <> VisualState.Animating Then Exit Sub

        If skipAnimation Then
            StopAnimation()
            _checked = value
            _targetChecked = value

            If playSound Then PlayCheckedStateSound()

            Invalidate()
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            Exit Sub
        End If

        ' Animation paths raise `CheckedChanged` later, from `FinishAnimation`, or at once if no
        ' frames exist.
        StartCheckAnimation(value, playSound)
    End Sub

    ''' <summary>
    ''' Both directions start on frame0, then end on frame1 when checking or on the blank frame when
    ''' unchecking. With two frames, index 0 shows at once, the first tick shows index 1, and the
    ''' second tick commits. At 80 ms that is about 160 ms.
    ''' </summary>
    Private Sub StartCheckAnimation(targetChecked As Boolean, playSound As Boolean)
        StopAnimation()
        _targetChecked = targetChecked

        If targetChecked Then
            _animationFrames = BuildFrameArray(_mfCheckFrame0, _mfCheckFrame1)
        Else
            _animationFrames = BuildFrameArray(_mfCheckFrame0, _mfUncheckedBlank)
        End If

        ' With no frames loaded, the new value is committed at once and the event is raised before
        ' this method returns.
        If _animationFrames Is Nothing OrElse _animationFrames.Length = 0 Then
            _checked = targetChecked
            If playSound Then PlayCheckedStateSound()
            Invalidate()
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            Exit Sub
        End If

        _animationIndex = 0
        _state = VisualState.Animating

        ' `_checked` still holds the old value here, so the sound is chosen from the target.
        ' `PlayCheckedStateSound` would pick the wrong one.
        If playSound Then PlayCheckedStateSoundForTarget(targetChecked)

        _animTimer.Interval = _animationDelayMs
        _animTimer.Start()

        Invalidate()
    End Sub

    ''' <summary>
    ''' Nothing frames are skipped, so the array holds 0, 1 or 2 frames in the order given.
    ''' </summary>
    Private Function BuildFrameArray(frameA As Metafile, frameB As Metafile) As Metafile()
        Dim frames As New List(Of Metafile)
        If frameA IsNot Nothing Then frames.Add(frameA)
        If frameB IsNot Nothing Then frames.Add(frameB)
        Return frames.ToArray()
    End Function

    Private Sub AnimTimer_Tick(sender As Object, e As EventArgs)
        If _animationFrames Is Nothing OrElse _animationFrames.Length = 0 Then
            FinishAnimation()
            Exit Sub
        End If

        ' Index 0 was shown when the animation started, so each tick first moves to the next frame
        ' and finishes once it runs past the last one.
        _animationIndex += 1

        If _animationIndex >= _animationFrames.Length Then
            FinishAnimation()
            Exit Sub
        End If

        Invalidate()
    End Sub

    ''' <summary>
    ''' State is reset before `CheckedChanged` is raised. Handlers therefore see the final `Checked`
    ''' value and may start a new toggle.
    ''' </summary>
    Private Sub FinishAnimation()
        _animTimer.Stop()
        _checked = _targetChecked
        _animationFrames = {}
        _animationIndex = 0
        _state = If(_mouseInside, VisualState.Hover, VisualState.Normal)
        Invalidate()
        RaiseEvent CheckedChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Only the timer, frames and state are cleared. `_checked` and `_targetChecked` are left as
    ''' they are, so callers that need a committed value set it themselves, as `SetChecked` does.
    ''' </summary>
    Private Sub StopAnimation()
        If _animTimer.Enabled Then _animTimer.Stop()
        _animationFrames = {}
        _animationIndex = 0
        If _state = VisualState.Animating Then
            _state = If(_mouseInside, VisualState.Hover, VisualState.Normal)
        End If
    End Sub

#End Region

#Region "Sound"

    ''' <summary>
    ''' Reads `_checked`, so callers assign the new value before calling this, as the two immediate
    ''' paths in `SetChecked` and `StartCheckAnimation` do.
    ''' </summary>
    Private Sub PlayCheckedStateSound()
        If _checked Then
            PlayUiSound(_wavChecked)
        Else
            PlayUiSound(_wavUnchecked)
        End If
    End Sub

    Private Sub PlayCheckedStateSoundForTarget(targetChecked As Boolean)
        If targetChecked Then
            PlayUiSound(_wavChecked)
        Else
            PlayUiSound(_wavUnchecked)
        End If
    End Sub

#End Region

#Region "Sizing / Layout Helpers"

    ''' <summary>
    ''' The caption is measured only once a handle exists; before that, 80x16 is used. Preferred
    ''' height is the larger of image+4 and caption+paddings, and preferred width is the paddings,
    ''' image, caption and 8. Example: 4+16+6+60+8 gives 94.
    ''' </summary>
    Private Sub UpdatePreferredSize()
        Dim imagePreferred = GetImagePreferredSize(Nothing)

        Dim captionW As Integer = 80
        Dim captionH As Integer = 16

        Try
            If IsHandleCreated Then
                Using g = CreateGraphics()
                    Dim sz = g.MeasureString(_caption, Font)
                    captionW = CInt(Math.Ceiling(sz.Width))
                    captionH = CInt(Math.Ceiling(sz.Height))
                End Using
            End If
        Catch
            captionW = 80
            captionH = 16
        End Try

        Dim preferredHeight = Math.Max(imagePreferred.Height + 4, captionH + _textPaddingTop + _textPaddingBottom)
        Dim preferredWidth = _imagePaddingLeft + imagePreferred.Width + _imagePaddingRight + captionW + 8

        MinimumSize = New Size(20, 18)

        ' Width is changed only when it is not positive or more than 40 px above the preferred
        ' width. With a preferred width of 94, a width of 200 becomes 94 and a width of 80 is
        ' kept. Height uses a 20 px margin the same way.
        If Width <= 0 OrElse Width > preferredWidth + 40 Then
            Width = Math.Max(40, preferredWidth)
        End If

        If Height <= 0 OrElse Height > preferredHeight + 20 Then
            Height = Math.Max(18, preferredHeight)
        End If

        If _autoSizeHeightToText Then UpdateHeightToFitText()
    End Sub

    ''' <summary>
    ''' The caller owns and disposes the result. NoWrap is added only when WordWrap is off, and
    ''' NoClip lets glyphs extend past the layout rectangle.
    ''' </summary>
    Private Function BuildStringFormat() As StringFormat
        Dim sf As New StringFormat()
        sf.Alignment = StringAlignment.Near
        sf.LineAlignment = StringAlignment.Near
        sf.Trimming = StringTrimming.EllipsisWord

        If _wordWrap Then
            sf.FormatFlags = StringFormatFlags.NoClip
        Else
            sf.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
        End If

        Return sf
    End Function

    ''' <summary>
    ''' Width limits the measurement only when wrapping. Unwrapped text is measured as one
    ''' unconstrained run. An empty caption or zero width returns 0, which `OnPaint` treats as "use
    ''' the full area".
    ''' </summary>
    Private Function MeasureTextHeight(g As Graphics, text As String, f As Font, maxW As Integer, sf As StringFormat) As Integer
        If maxW <= 0 OrElse String.IsNullOrEmpty(text) Then Return 0

        Dim size As SizeF
        If _wordWrap Then
            size = g.MeasureString(text, f, maxW, sf)
        Else
            size = g.MeasureString(text, f)
        End If

        Return CInt(Math.Ceiling(size.Height))
    End Function

    ''' <summary>
    ''' LicenseManager reports design mode inside the constructor, before `Site` is assigned, and
    ''' `Site.DesignMode` covers the time after that.
    ''' </summary>
    Private Function IsDesignTime() As Boolean
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Return True
        If Site IsNot Nothing AndAlso Site.DesignMode Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Skipped in the designer, so only runtime heights grow. Example: image height 16, measured
    ''' text 30 and paddings 2+2 give max(20,34)=34, at least 20. Height is raised to that only if
    ''' it is smaller, and measurement errors are swallowed.
    ''' </summary>
    Private Sub UpdateHeightToFitText()
        If IsDesignTime() Then Exit Sub

        Dim mf = GetCurrentMetafile()
        Dim imgRect = GetImageRect(mf)
        Dim textRect = GetTextRect(imgRect)

        If textRect.Width <= 0 Then Exit Sub

        Try
            Using g = CreateGraphics()
                Dim sf = BuildStringFormat()
                Dim measuredTextHeight = MeasureTextHeight(g, _caption, Font, textRect.Width, sf)
                sf.Dispose()

                Dim imgSize = GetImagePreferredSize(mf)
                Dim needed = Math.Max(imgSize.Height + 4, measuredTextHeight + _textPaddingTop + _textPaddingBottom)
                needed = Math.Max(needed, 20)

                If Height < needed Then Height = needed
            End Using
        Catch
        End Try
    End Sub

#End Region

#Region "Metafile / Sound Helpers"

    ''' <summary>
    ''' Accepts a byte array as is, or reads an UnmanagedMemoryStream from position 0 and restores
    ''' its position afterward. A short read is trimmed to the bytes actually read. Other object
    ''' types, zero bytes read and read errors all give Nothing.
    ''' </summary>
    Private Function GetResourceBytes(resObj As Object) As Byte()
        If resObj Is Nothing Then Return Nothing

        Dim b() As Byte = TryCast(resObj, Byte())
        If b IsNot Nothing Then Return b

        Dim s As UnmanagedMemoryStream = TryCast(resObj, UnmanagedMemoryStream)
        If s IsNot Nothing Then
            Try
                Dim data(CInt(s.Length) - 1) As Byte
                Dim oldPos As Long = 0
                If s.CanSeek Then
                    oldPos = s.Position
                    s.Position = 0
                End If
                Dim readBytes As Integer = s.Read(data, 0, data.Length)
                If s.CanSeek Then s.Position = oldPos
                If readBytes <> data.Length Then
                    If readBytes <= 0 Then Return Nothing
                    Dim trimmed(readBytes - 1) As Byte
                    Buffer.BlockCopy(data, 0, trimmed, 0, readBytes)
                    Return trimmed
                End If
                Return data
            Catch
                Return Nothing
            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Scans every offset for the four-byte marker. Each chunk runs from one marker to the next, or
    ''' to the end, and bytes before the first marker are dropped. Example: 100 bytes with markers
    ''' at 0 and 60 give chunks of 60 and 40 bytes. No marker gives the whole array as one chunk,
    ''' and fewer than 4 bytes give an empty list.
    ''' </summary>
    Private Function SplitPlaceableWmfChunks(data() As Byte) As List(Of Byte())
        Dim chunks As New List(Of Byte())
        If data Is Nothing OrElse data.Length < 4 Then Return chunks

        Dim starts As New List(Of Integer)

        For i As Integer = 0 To data.Length - 4
            If data(i) = &HD7 AndAlso data(i + 1) = &HCD AndAlso data(i + 2) = &HC6 AndAlso data(i + 3) = &H9A Then
                starts.Add(i)
            End If
        Next

        If starts.Count = 0 Then
            chunks.Add(data)
            Return chunks
        End If

        For i As Integer = 0 To starts.Count - 1
            Dim startPos = starts(i)
            Dim endPos As Integer
            If i < starts.Count - 1 Then
                endPos = starts(i + 1)
            Else
                endPos = data.Length
            End If

            Dim len = endPos - startPos
            If len <= 0 Then Continue For

            Dim chunk(len - 1) As Byte
            Buffer.BlockCopy(data, startPos, chunk, 0, len)
            chunks.Add(chunk)
        Next

        Return chunks
    End Function

    ''' <summary>
    ''' The backing stream goes back through ByRef, so the caller's field owns it. If the metafile
    ''' cannot be built, the stream is disposed and the field is set to Nothing. Empty data returns
    ''' Nothing without creating a stream.
    ''' </summary>
    Private Function LoadMetafileFromBytes(data() As Byte, ByRef backingStream As MemoryStream) As Metafile
        Try
            If data Is Nothing OrElse data.Length = 0 Then Return Nothing
            backingStream = New MemoryStream(data)
            Return New Metafile(backingStream)
        Catch
            SafeDispose(backingStream)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ByRef lets this clear the caller's field even when Dispose throws, so the same object is not
    ''' disposed twice by a later call.
    ''' </summary>
    Private Sub SafeDispose(Of T As Class)(ByRef obj As T)
        Try
            Dim d = TryCast(obj, IDisposable)
            If d IsNot Nothing Then d.Dispose()
        Catch
        Finally
            obj = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Nothing plays when sounds are off, the control is disabled, or the bytes are empty. The hub
    ''' is tried first, and winmm is used when the hub is missing, returns False, or throws.
    ''' </summary>
    Private Sub PlayUiSound(wavBytes() As Byte)
        If Not _soundsEnabled Then Exit Sub
        If Not Enabled Then Exit Sub
        If wavBytes Is Nothing OrElse wavBytes.Length = 0 Then Exit Sub

        ' Prefer the central owner if it exists in the project.
        Try
            If TryPlayThroughFrontierSoundHub(wavBytes) Then
                Exit Sub
            End If
        Catch
        End Try

        ' Fallback that plays the sound directly through winmm.
        WinmmSound.PlayWavBytes(wavBytes)
    End Sub

    ''' <summary>
    ''' Finds the hub type by simple name and invokes its static Ensure method, of any visibility,
    ''' with this control's handle. A missing type, a missing method or a signature mismatch ends
    ''' silently.
    ''' </summary>
    Private Sub TryEnsureFrontierSoundHub()
        Try
            Dim t = FindTypeByName("FrontierSoundHub")
            If t Is Nothing Then Exit Sub

            Dim m = t.GetMethod("Ensure", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
            If m Is Nothing Then Exit Sub

            m.Invoke(Nothing, New Object() {Handle})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Calls the hub's static TryPlay with the handle, the bytes and fixed extra arguments. Only a
    ''' Boolean True result counts as played.
    ''' </summary>
    Private Function TryPlayThroughFrontierSoundHub(wavBytes() As Byte) As Boolean
        Try
            Dim t = FindTypeByName("FrontierSoundHub")
            If t Is Nothing Then Return False

            Dim m = t.GetMethod("TryPlay", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
            If m Is Nothing Then Return False

            Dim r = m.Invoke(Nothing, New Object() {Handle, wavBytes, 100, 0, False})
            If TypeOf r Is Boolean Then Return CBool(r)
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns the first type in the executing assembly whose simple name matches, ignoring case
    ''' and namespace. Nothing is cached, so the whole type list is walked on every call, and any
    ''' load failure gives Nothing.
    ''' </summary>
    Private Function FindTypeByName(typeName As String) As Type
        Try
            Dim asm = System.Reflection.Assembly.GetExecutingAssembly()
            Dim types = asm.GetTypes()

            For Each t In types
                If String.Equals(t.Name, typeName, StringComparison.OrdinalIgnoreCase) Then
                    Return t
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Static-only helper: the private constructor keeps it from being instantiated.
    ''' </summary>
    Friend NotInheritable Class WinmmSound

#Region "WinMM"

        ''' <summary>
        ''' Declared to take a pointer, so SND_MEMORY can hand winmm an in-memory WAV image instead
        ''' of a file name.
        ''' </summary>
        <DllImport("winmm.dll", CharSet:=CharSet.Auto)>
        Private Shared Function PlaySound(pszSound As IntPtr, hmod As IntPtr, fdwSound As UInteger) As Boolean
        End Function

        Private Const SND_ASYNC As UInteger = &H1UI
        Private Const SND_MEMORY As UInteger = &H4UI
        Private Const SND_NODEFAULT As UInteger = &H2UI
        Private Const SND_NOSTOP As UInteger = &H10UI

#End Region

        Private Sub New()
        End Sub

        Public Shared Sub PlayWavBytes(wav() As Byte)
            ' Arrays shorter than 44 bytes are ignored without an attempt to play them.
            If wav Is Nothing OrElse wav.Length < 44 Then Return

            Dim p As IntPtr = IntPtr.Zero
            Try
                ' With SND_ASYNC, PlaySound returns before playback ends, so the unmanaged copy
                ' must outlive this call.
                p = Marshal.AllocHGlobal(wav.Length)
                Marshal.Copy(wav, 0, p, wav.Length)

                ' Async + NoDefault + NoStop
                PlaySound(p, IntPtr.Zero, SND_ASYNC Or SND_MEMORY Or SND_NODEFAULT Or SND_NOSTOP)

                ' Free our unmanaged buffer after a conservative async delay.
                Dim playMs = EstimateWavDurationMs(wav)
                Dim bufferToFree = p
                Dim th As New Thread(
                    Sub()
                        Try
                            Thread.Sleep(Math.Max(150, playMs + 150))
                        Catch
                        End Try
                        Try
                            If bufferToFree <> IntPtr.Zero Then Marshal.FreeHGlobal(bufferToFree)
                        Catch
                        End Try
                    End Sub
                )
                ' A background thread does not keep the process alive while it waits to free the
                ' buffer.
                th.IsBackground = True
                th.Start()
                ' Ownership has passed to the thread, so clearing `p` keeps the Catch block from
                ' freeing the same buffer a second time.
                p = IntPtr.Zero
            Catch
                If p <> IntPtr.Zero Then
                    Try : Marshal.FreeHGlobal(p) : Catch : End Try
                End If
            End Try
        End Sub

        ' Simple RIFF/WAV duration estimate (no full decoder).
        Private Shared Function EstimateWavDurationMs(wav() As Byte) As Integer
            Try
                ' Minimal RIFF/WAVE parser: find fmt  + data .
                Dim pos As Integer = 12
                Dim byteRate As Integer = 0
                Dim dataLen As Integer = 0

                While pos + 8 <= wav.Length
                    Dim id As UInteger = ReadU32(wav, pos)
                    Dim sz As Integer = CInt(ReadU32(wav, pos + 4))
                    pos += 8
                    If sz < 0 Then Exit While
                    If pos + sz > wav.Length Then Exit While

                    If id = &H20746D66UI Then ' "fmt "
                        If sz >= 16 Then
                            ' ByteRate at offset 8 within fmt chunk (little-endian)
                            byteRate = CInt(ReadU32(wav, pos + 8))
                        End If
                    ElseIf id = &H61746164UI Then ' "data"
                        dataLen = sz
                        Exit While
                    End If

                    pos += sz
                    If (pos And 1) = 1 Then pos += 1
                End While

                If byteRate > 0 AndAlso dataLen > 0 Then
                    Dim seconds = dataLen / CDbl(byteRate)
                    Return CInt(seconds * 1000.0R)
                End If
            Catch
            End Try

            Return 400
        End Function

        ''' <summary>
        ''' Assembles a little-endian unsigned 32-bit value from four bytes starting at `o`. The
        ''' caller keeps `o + 3` inside the array.
        ''' </summary>
        Private Shared Function ReadU32(b() As Byte, o As Integer) As UInteger
            Return CUInt(b(o)) Or (CUInt(b(o + 1)) << 8) Or (CUInt(b(o + 2)) << 16) Or (CUInt(b(o + 3)) << 24)
        End Function

    End Class

End Class
