' Renders a label-like user control whose text is drawn either by TextRenderer or, by default, by
' GDI DrawText with a cached non-antialiased copy of the control's font. Layout-affecting setters
' and events call UpdateAutosize, which resizes to GetPreferredSize when AutoSize is on, and
' UpdateHeightToFitText, which only grows Height, and then Invalidate. Measuring and painting
' build their flags from the same wrap, alignment, mnemonic and ellipsis settings. The aliased
' HFONT is created lazily, keyed by a font signature, and deleted on font change. An optional snap
' copies a parent's background colour until BackColor is set from outside.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

<DesignerCategory("Code")> _
<DefaultProperty("Caption")> _
<ToolboxBitmap(GetType(FrontierLabelControl), "FrontierLabelControl.bmp")> _
<ToolboxItem(True)> _
Partial Public Class FrontierLabelControl
    Inherits UserControl

    ' -----------------------------------------------------------------------
    ' Public properties
    ' -----------------------------------------------------------------------

    ' Shows 'Text' in the Properties window with a multiline editor.
    <Category("Appearance")> _
    <Localizable(True)> _
    <Browsable(True)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    <Editor(GetType(System.ComponentModel.Design.MultilineStringEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    <Description("Text displayed by the label. Supports CR/LF newlines.")> _
    Public Overrides Property Text() As String
        Get
            ' Caption forwards to this getter and setter, so both names read and write the same
            ' underlying base Text.
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            ' An ordinal comparison skips work when the value is unchanged, so a case-only change
            ' such as "ok" to "OK" still resizes and repaints.
            If String.Equals(MyBase.Text, value, StringComparison.Ordinal) Then Exit Property
            MyBase.Text = value
            ' Autosize runs before the height fit, so the height fit sees the Size that autosize
            ' just chose; the height fit exits anyway while AutoSize is on.
            UpdateAutosize()
            UpdateHeightToFitText()
            Invalidate()
        End Set
    End Property

    ' Designer-friendly alias: serializes like Text and shows in the Properties window.
    <Category("Appearance")> _
    <Localizable(True)> _
    <Browsable(True)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    <Editor(GetType(System.ComponentModel.Design.MultilineStringEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    <Description("Designer-friendly alias for Text. Supports CR/LF newlines.")> _
    Public Property Caption() As String
        Get
            Return Text
        End Get
        Set(ByVal value As String)
            ' Assigning through Text, not MyBase.Text, keeps the equality check, autosize, height
            ' fit and repaint on the Caption path too.
            Text = value
        End Set
    End Property

    ' If True, text is drawn through GDI with anti-aliasing turned off.
    <Category("Appearance")> _
    <Description("If True, draws text as hard aliased (single-bit) using GDI with NONANTIALIASED_QUALITY. If False, draws like a normal WinForms Label (TextRenderer).")> _
    <DefaultValue(True)> _
    Public Property UseAliasedText() As Boolean
        Get
            Return _useAliasedText
        End Get
        Set(ByVal value As Boolean)
            ' Switching renderer changes the measured size, because the GDI path and TextRenderer
            ' measure differently, so the size is recomputed as well as repainted.
            If _useAliasedText = value Then Exit Property
            _useAliasedText = value
            Invalidate()
            UpdateAutosize()
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True, matching the DefaultValue attribute, so a new control draws through the
    ''' aliased GDI path unless this is turned off.
    ''' </summary>
    Private _useAliasedText As Boolean = True

    ' Mimics Label.TextAlign semantics (alignment of the text within the control's client rect).
    <Category("Appearance")> _
    <DefaultValue(GetType(ContentAlignment), "MiddleLeft")> _
    Public Property TextAlign() As ContentAlignment
        Get
            Return _textAlign
        End Get
        Set(ByVal value As ContentAlignment)
            ' Alignment feeds both flag builders, so a change reaches measurement and painting
            ' alike.
            If _textAlign = value Then Exit Property
            _textAlign = value
            Invalidate()
            UpdateAutosize()
        End Set
    End Property
    Private _textAlign As ContentAlignment = ContentAlignment.MiddleLeft

    ''' <summary>
    ''' When True, both the TextRenderer and GDI flag builders add end-ellipsis, so text that
    ''' overflows the drawing rectangle is cut with an ellipsis.
    ''' </summary>
    <Category("Appearance")> _
    <DefaultValue(False)> _
    Public Property AutoEllipsis() As Boolean
        Get
            Return _autoEllipsis
        End Get
        Set(ByVal value As Boolean)
            If _autoEllipsis = value Then Exit Property
            _autoEllipsis = value
            Invalidate()
            UpdateAutosize()
        End Set
    End Property
    Private _autoEllipsis As Boolean = False

    ' Only effectively relevant when AutoSize is False.
    <Category("Appearance")> _
    <DefaultValue(False)> _
    Public Property WordWrap() As Boolean
        Get
            Return _wordWrap
        End Get
        Set(ByVal value As Boolean)
            ' Wrapping changes line breaks and so the height, which is why this setter also runs
            ' the height fit.
            If _wordWrap = value Then Exit Property
            _wordWrap = value
            Invalidate()
            UpdateAutosize()
            UpdateHeightToFitText()
        End Set
    End Property
    Private _wordWrap As Boolean = False

    ' When AutoSize=true, the label will resize. When AutoSize=false and WordWrap=true, we can still 
    ' optionally size the height to fit wrapped text (keeping the designer-specified width).
    <Category("Layout")> _
    <DefaultValue(False)> _
    <Description("If True, increases Height to fit the label text while keeping the current Width.")> _
    Public Property AutoSizeHeightToText() As Boolean
        Get
            Return _autoSizeHeightToText
        End Get
        Set(ByVal value As Boolean)
            If _autoSizeHeightToText = value Then Exit Property
            _autoSizeHeightToText = value
            ' Only turning the option on triggers a fit; turning it off leaves the current Height
            ' as it is, since the fit never shrinks.
            If value Then UpdateHeightToFitText()
            Invalidate()
        End Set
    End Property
    Private _autoSizeHeightToText As Boolean = False

    ' Controls whether '&' marks an accelerator prefix (underline) exactly like Label.UseMnemonic.
    <Category("Behavior")> _
    <DefaultValue(True)> _
    Public Property UseMnemonic() As Boolean
        Get
            Return _useMnemonic
        End Get
        Set(ByVal value As Boolean)
            ' The mnemonic setting decides whether "&" is hidden and underlines the next character
            ' or drawn literally, which changes the measured width.
            If _useMnemonic = value Then Exit Property
            _useMnemonic = value
            Invalidate()
            UpdateAutosize()
        End Set
    End Property
    Private _useMnemonic As Boolean = True

    ''' <summary>
    ''' The setter has no equality check, so assigning True again reapplies the parent colour;
    ''' assigning False leaves the current BackColor in place.
    ''' </summary>
    <Category("Appearance")> _
    <Description("If True, and if you have not explicitly set BackColor, the control will snap its BackColor to a Panel parent BackColor or FrontierRgnwndControl.BalloonBackColor.")> _
    <DefaultValue(False)> _
    Public Property SnapBackColorToParent() As Boolean
        Get
            Return _snapBackColorToParent
        End Get
        Set(ByVal value As Boolean)
            _snapBackColorToParent = value
            If value Then ApplyParentBackColorIfApplicable()
        End Set
    End Property
    Private _snapBackColorToParent As Boolean = False

    ' avoids re-applying parent background color after user intentionally sets backcolor
    Private _userBackColorSet As Boolean = False
    ''' <summary>
    ''' Set around every internal BackColor assignment so OnBackColorChanged can tell those apart
    ''' from a caller's assignment.
    ''' </summary>
    Private _internalBackColorChange As Boolean = False
    ''' <summary>The parent whose BackColorChanged is hooked, so a move unhooks it.</summary>
    Private _hookedParent As Control = Nothing

    ' -----------------------------------------------------------------------
    ' Constructor
    ' -----------------------------------------------------------------------

    Public Sub New()
        InitializeComponent()

        ' Label-ish defaults
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        ' The black foreground and the fixed 8.25pt font replace only the framework defaults, so
        ' values a derived or inherited ambient setting already supplied are kept.
        If ForeColor = SystemColors.ControlText Then ForeColor = Color.Black
        If Font Is Nothing OrElse Font.Equals(Control.DefaultFont) Then
            Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point)
        End If

        ' Transparent background and no padding, like a plain label. The flag keeps this default
        ' from counting as a caller's BackColor, so parent snapping can still replace it.
        _internalBackColorChange = True
        BackColor = Color.Transparent
        _internalBackColorChange = False
        ' The first autosize runs here, after the font and padding are final, so an AutoSize
        ' control starts at its measured text size.
        Padding = New System.Windows.Forms.Padding(0)

        UpdateAutosize()
    End Sub

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()

        ' The guard makes this block run once per instance, even if the handle is later recreated
        ' and OnCreateControl runs again.
        If _didInit Then Exit Sub
        _didInit = True

        TabStop = False
        ' Clearing Selectable and TabStop keeps the label out of focus and tab order, as a plain
        ' label behaves.
        SetStyle(ControlStyles.Selectable, False)
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        ' UpdateStyles applies the style bits just set to the already created window.
        UpdateStyles()
    End Sub

    Private _didInit As Boolean = False

    ' -----------------------------------------------------------------------
    ' Event delegates
    ' -----------------------------------------------------------------------

    Protected Overrides Sub OnBackColorChanged(ByVal e As System.EventArgs)
        ' The base call raises BackColorChanged before the flag is checked.
        MyBase.OnBackColorChanged(e)

        ' Any change outside the internal flag marks the colour as caller-set; nothing clears the
        ' mark afterwards, so from then on parent snapping stops for good.
        If Not _internalBackColorChange Then
            _userBackColorSet = True
        End If

        Invalidate()
    End Sub

    ' -----------------------------------------------------------------------
    ' Snap backcolor to parent
    ' -----------------------------------------------------------------------

    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        MyBase.OnParentChanged(e)
        ' Handlers are rewired before snapping so later colour changes on the new parent are
        ' followed as well.
        AddRemoveParentHandlers()
        ApplyParentBackColorIfApplicable()
    End Sub

    ''' <summary>
    ''' Keeps exactly one BackColorChanged subscription, on the current parent, by unhooking the
    ''' previously remembered parent rather than the new one.
    ''' </summary>
    Private Sub AddRemoveParentHandlers()
        ' Remove then add to avoid double-handlers if re-parented.
        Try
            ' The handler is removed from the parent it was added to before it is added, so
            ' repeated parent changes leave at most one subscription, on the current parent.
            If _hookedParent IsNot Nothing Then
                RemoveHandler _hookedParent.BackColorChanged, AddressOf Parent_BackColorChanged
            End If
        Catch
            ' ignore
        End Try

        Try
            If Parent IsNot Nothing Then
                AddHandler Parent.BackColorChanged, AddressOf Parent_BackColorChanged
            End If
            ' The parent is remembered even when it is Nothing, so after removal from a container
            ' the next call has nothing stale to unhook.
            _hookedParent = Parent
        Catch
            ' ignore
        End Try
    End Sub

    Private Sub Parent_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A parent colour change re-runs the same checks, so it has no effect once the caller has
        ' set BackColor or snapping is off.
        ApplyParentBackColorIfApplicable()
    End Sub

    Private Sub ApplyParentBackColorIfApplicable()
        ' Three preconditions must hold: snapping enabled, a parent present and no caller-set
        ' colour.
        If Not _snapBackColorToParent Then Exit Sub
        If Parent Is Nothing Then Exit Sub
        If _userBackColorSet Then Exit Sub

        ' TryCast also matches subclasses of Panel, so any Panel-derived parent supplies its own
        ' BackColor.
        Dim p As System.Windows.Forms.Panel = TryCast(Parent, System.Windows.Forms.Panel)
        If p IsNot Nothing Then
            _internalBackColorChange = True
            BackColor = p.BackColor
            _internalBackColorChange = False
            ' Reasserting False keeps the mark clear even though a BackColor assignment just
            ' happened.
            _userBackColorSet = False
            Exit Sub
        End If

        ' For a FrontierRgnwndControl parent, snap to its BalloonBackColor (looked up by name).
        Try
            Dim parentType As System.Type = Parent.[GetType]()
            ' The parent is recognised by type name alone, compared case-insensitively, and its
            ' property is read by reflection, so no compile-time reference to that type is needed.
            If String.Equals(parentType.Name, "FrontierRgnwndControl", StringComparison.OrdinalIgnoreCase) Then
                Dim balloonBackColorProperty As System.Reflection.PropertyInfo = parentType.GetProperty("BalloonBackColor")
                ' The property is used only if it exists and is typed exactly as Color; otherwise
                ' nothing changes and the colour stays as it was.
                If balloonBackColorProperty IsNot Nothing AndAlso balloonBackColorProperty.PropertyType Is GetType(System.Drawing.Color) Then
                    Dim value As Object = balloonBackColorProperty.GetValue(Parent, Nothing)
                    Dim balloonBackColor As System.Drawing.Color
                    ' A Nothing result becomes the default Color value rather than throwing on
                    ' DirectCast.
                    If value Is Nothing Then balloonBackColor = Nothing Else balloonBackColor = DirectCast(value, System.Drawing.Color)
                    _internalBackColorChange = True
                    BackColor = balloonBackColor
                    _internalBackColorChange = False
                    _userBackColorSet = False
                    Exit Sub
                End If
            End If
        Catch
            ' ignore
        End Try
    End Sub

    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
        MyBase.OnFontChanged(e)
        ' The cached aliased HFONT was made from the old font, so it is dropped before
        ' remeasuring; the next measure or paint rebuilds it.
        InvalidateFontCache()
        UpdateAutosize()
        UpdateHeightToFitText()
        Invalidate()
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)
        UpdateAutosize()
        ' Setting Text through the property also gets here, so both paths end in the same autosize
        ' and height fit.
        UpdateHeightToFitText()
        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' Only the colour changes on enable or disable, since OnPaint picks GrayText when
        ' disabled, so no remeasure is needed.
        Invalidate()
    End Sub

    Protected Overrides Sub OnForeColorChanged(ByVal e As EventArgs)
        MyBase.OnForeColorChanged(e)
        Invalidate()
    End Sub

    Private Sub InvalidateFontCache()
        ' Clearing the signature and deleting the handle forces EnsureAliasedFontCache to create a
        ' new HFONT; the handle is zeroed so it is never deleted twice.
        _lastFontSignature = ""
        If _hfontAliased <> IntPtr.Zero Then
            DeleteObject(_hfontAliased)
            _hfontAliased = IntPtr.Zero
        End If
    End Sub

    Protected Overrides Sub OnAutoSizeChanged(ByVal e As EventArgs)
        MyBase.OnAutoSizeChanged(e)
        ' Turning AutoSize on resizes at once; turning it off lets the height fit take over if
        ' that option is on.
        UpdateAutosize()
        UpdateHeightToFitText()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' Growing Height here raises OnResize again, but the second pass finds Height already at
        ' the desired value, so the recursion stops after one step.
        If _autoSizeHeightToText Then UpdateHeightToFitText()
    End Sub

    Protected Overrides Sub OnPaddingChanged(ByVal e As EventArgs)
        MyBase.OnPaddingChanged(e)
        ' Padding is added into every measured size, so a change resizes both dimensions.
        UpdateAutosize()
        UpdateHeightToFitText()
        Invalidate()
    End Sub

    ' -----------------------------------------------------------------------
    ' Measurement / autosize
    ' -----------------------------------------------------------------------

    Private Sub UpdateAutosize()
        ' Does nothing when AutoSize is off, so a fixed-size control keeps the size the designer
        ' gave it.
        If Not AutoSize Then Exit Sub

        ' Size.Empty asks GetPreferredSize for an unconstrained size; the clamps then keep at
        ' least 1x1 even for empty text.
        Dim sz As Size = GetPreferredSize(Size.Empty)
        If sz.Width < 1 Then sz.Width = 1
        If sz.Height < 1 Then sz.Height = 1
        Size = sz
    End Sub

    Public Overrides Function GetPreferredSize(ByVal proposedSize As Size) As Size
        ' Null text is measured as an empty string, so the result is then just the padding.
        Dim s As String = If(Text, String.Empty)

        ' We'll account for Padding by subtracting it from the wrap width and adding it back.
        Dim pad As Padding = Padding
        Dim calcW As Integer = proposedSize.Width
        ' A width of 0 or less, as sent by UpdateAutosize, becomes 200; with Padding left 3 and
        ' right 2 the wrap width is 195, and the Math.Max floor keeps it at least 1 when padding
        ' is wider.
        If calcW <= 0 Then calcW = 200 ' reasonable default when WordWrap and width not known
        calcW = Math.Max(1, calcW - pad.Left - pad.Right)

        Dim result As Size

        ' Each branch measures with the same renderer and flags that painting uses, so the
        ' measured and painted layouts agree.
        If UseAliasedText Then
            result = MeasureTextGdiAliased(s, calcW)
        Else
            Dim nativeFlags As TextFormatFlags = BuildTextFormatFlagsForDraw()

            ' TextRenderer supports full measurement too; for wrap, we must provide a constrained width.
            If IsMultiline(s) Then
                If WordWrap Then
                    result = TextRenderer.MeasureText(s, Font, New Size(calcW, Integer.MaxValue), nativeFlags)
                Else
                    result = TextRenderer.MeasureText(s, Font, New Size(Integer.MaxValue, Integer.MaxValue), nativeFlags)
                End If
            Else
                result = TextRenderer.MeasureText(s, Font, New Size(Integer.MaxValue, Integer.MaxValue), nativeFlags)
            End If
        End If

        ' Match WinForms: preferred size includes padding.
        result.Width += pad.Left + pad.Right
        ' Padding is added back after measuring; for example text measured at 150 by 13 with
        ' padding 3, 2, 1, 1 yields 155 by 15.
        result.Height += pad.Top + pad.Bottom
        Return result
    End Function

    ''' <summary>
    ''' Measures with DT_CALCRECT, where DrawText draws nothing and instead widens or extends the
    ''' rectangle passed by reference to fit the text.
    ''' </summary>
    Private Function MeasureTextGdiAliased(ByVal s As String, ByVal wrapWidth As Integer) As Size
        ' Aliased DrawText measurement using the selected HFONT.
        EnsureAliasedFontCache()

        If _hfontAliased = IntPtr.Zero Then
            ' Without a usable aliased HFONT, measurement falls back to TextRenderer with the
            ' control font and no width limit.
            Return TextRenderer.MeasureText(s, Font)
        End If

        Dim flags As UInteger = BuildDrawTextFlags(s, True)
        Dim r As RECT
        r.Left = 0
        r.Top = 0
        ' A right edge of 0 leaves width unconstrained for single-line measuring; only with word
        ' wrap is the width fixed so lines break at wrapWidth.
        r.Right = If(_wordWrap, Math.Max(1, wrapWidth), 0)
        r.Bottom = 0

        Dim hdc As IntPtr = IntPtr.Zero
        Dim oldFont As IntPtr = IntPtr.Zero
        Dim g As Graphics = Nothing

        Try
            ' A temporary Graphics supplies a device context matching the control so measurement
            ' happens without a paint event.
            g = CreateGraphics()
            hdc = g.GetHdc()
            oldFont = SelectObject(hdc, _hfontAliased)

            DrawTextW(hdc, s, s.Length, r, flags)

            ' The rectangle was updated in place by DrawTextW; negative extents are clamped to 0.
            Dim w As Integer = Math.Max(0, r.Right - r.Left)
            Dim h As Integer = Math.Max(0, r.Bottom - r.Top)
            Return New Size(w, h)
        Catch
            ' fallback
            Return TextRenderer.MeasureText(s, Font)
        Finally
            Try
                If hdc <> IntPtr.Zero Then
                    ' The original font is selected back so the cached HFONT does not stay
                    ' selected in this DC, then the DC is released, both before the Graphics goes.
                    If oldFont <> IntPtr.Zero Then SelectObject(hdc, oldFont)
                    ' The DC from GetHdc must be released before the Graphics is disposed,
                    ' otherwise the Graphics cannot be used or freed normally.
                    g.ReleaseHdc(hdc)
                End If
            Catch
                ' ignore
            End Try
            If g IsNot Nothing Then g.Dispose()
        End Try
    End Function

    ' When AutoSize=false and WordWrap=true, we can optionally grow Height to fit wrapped text.
    Private Sub UpdateHeightToFitText()
        ' Runs only when the option is on, AutoSize is off and the control is not in design mode;
        ' both design-time checks are needed because LicenseManager covers construction and Site
        ' covers a sited control.
        If Not _autoSizeHeightToText Then Exit Sub
        If AutoSize Then Exit Sub
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Exit Sub
        If Site IsNot Nothing AndAlso Site.DesignMode Then Exit Sub

        Dim s As String = If(Text, String.Empty)
        Dim pad As Padding = Padding

        ' The control's current client width minus horizontal padding is the wrap width, so Width
        ' is kept and only Height adapts.
        Dim w As Integer = ClientSize.Width - pad.Left - pad.Right
        If w <= 0 Then Exit Sub

        Dim sz As Size

        If UseAliasedText Then
            sz = MeasureTextGdiAliased(s, w)
        Else
            Dim nativeFlags As TextFormatFlags = BuildTextFormatFlagsForDraw()

            ' Ensure wrapping constraints produce wrapped measurement when appropriate.
            If WordWrap OrElse IsMultiline(s) Then
                ' WordBreak is forced when wrapping or multiline so the measure honours width w
                ' even if the draw flags alone would not.
                nativeFlags = nativeFlags Or TextFormatFlags.WordBreak
            End If

            sz = TextRenderer.MeasureText(s, Font, New Size(w, Integer.MaxValue), nativeFlags)
        End If

        Dim desiredH As Integer = sz.Height + pad.Top + pad.Bottom
        ' Example: a measured height of 45 with padding top 2 and bottom 2 wants 49; a 30-pixel
        ' control grows to 49 while a 60-pixel one stays 60.
        desiredH = Math.Max(1, desiredH)

        ' Only ever grow height.
        If Height < desiredH Then Height = desiredH
    End Sub

    ' -----------------------------------------------------------------------
    ' Painting
    ' -----------------------------------------------------------------------

    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
        ' A transparent label lets the base paint the parent's background; an opaque BackColor is filled in OnPaint.
        If BackColor = Color.Transparent Then MyBase.OnPaintBackground(pevent)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim g As Graphics = e.Graphics
        ' The whole client area is filled, padding included, while text is confined to the padded
        ' rectangle below.
        Dim r As Rectangle = ClientRectangle

        ' Paint our own background to match Label semantics for opaque BackColor.
        If BackColor <> Color.Transparent Then
            Using b As New SolidBrush(BackColor)
                g.FillRectangle(b, r)
            End Using
        End If

        Dim s As String = If(Text, String.Empty)
        ' Empty text stops after the background is painted, so an opaque label still shows its
        ' colour.
        If s.Length = 0 Then Exit Sub

        Dim pad As Padding = Padding
        ' Padding is taken off each side and the width and height are floored at 0; if nothing is
        ' left, nothing is drawn.
        Dim cr As Rectangle = New Rectangle(r.Left + pad.Left, r.Top + pad.Top, Math.Max(0, r.Width - pad.Left - pad.Right), Math.Max(0, r.Height - pad.Top - pad.Bottom))
        If cr.Width <= 0 OrElse cr.Height <= 0 Then Exit Sub

        ' A disabled label always draws in the system GrayText colour, whatever ForeColor is.
        Dim c As Color = If(Enabled, ForeColor, SystemColors.GrayText)

        If UseAliasedText Then
            DrawTextGdiAliased(g, cr, s, c)
        Else
            TextRenderer.DrawText(g, s, Font, cr, c, BuildTextFormatFlagsForDraw())
        End If
    End Sub

    ''' <summary>
    ''' Selects the cached aliased HFONT into the paint Graphics' DC and calls DrawTextW, restoring
    ''' the DC's original font afterwards.
    ''' </summary>
    Private Sub DrawTextGdiAliased(ByVal g As Graphics, ByVal r As Rectangle, ByVal s As String, ByVal c As Color)
        EnsureAliasedFontCache()

        ' If the non-antialiased font could not be created, TextRenderer draws instead so the
        ' label is never left blank.
        If _hfontAliased = IntPtr.Zero Then
            ' Fallback: native-ish
            TextRenderer.DrawText(g, s, Font, r, c, BuildTextFormatFlagsForDraw())
            Exit Sub
        End If

        Dim hdc As IntPtr = IntPtr.Zero
        Dim oldFont As IntPtr = IntPtr.Zero

        Try
            hdc = g.GetHdc()
            ' SelectObject returns the previously selected font, which Finally selects back before
            ' releasing the DC.
            oldFont = SelectObject(hdc, _hfontAliased)

            ' Transparent background for the actual text run
            SetBkMode(hdc, BkMode.TRANSPARENT)

            ' Text color
            SetTextColor(hdc, ColorToRgb(c))

            ' Draw
            Dim rr As RECT = New RECT(r.Left, r.Top, r.Right, r.Bottom)
            ' RTL reading order is added only for RightToLeft.Yes; Inherit and No keep
            ' left-to-right order.
            Dim flags As UInteger = BuildDrawTextFlags(s, False)
            If RightToLeft = Windows.Forms.RightToLeft.Yes Then flags = flags Or DT_RTLREADING

            DrawTextW(hdc, s, s.Length, rr, flags)
        Catch
            ' If GDI path fails for some reason, fallback to TextRenderer so we never blank the label.
            Try
                If hdc <> IntPtr.Zero Then
                    g.ReleaseHdc(hdc)
                    ' Zeroing the handle after release keeps Finally from releasing it a second
                    ' time.
                    hdc = IntPtr.Zero
                End If
            Catch
                ' ignore
            End Try
            TextRenderer.DrawText(g, s, Font, r, c, BuildTextFormatFlagsForDraw())
        Finally
            Try
                If hdc <> IntPtr.Zero Then
                    If oldFont <> IntPtr.Zero Then SelectObject(hdc, oldFont)
                    g.ReleaseHdc(hdc)
                End If
            Catch
                ' ignore
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Always starts with NoPadding, so TextRenderer adds no inner margin and Padding alone sets
    ''' the gap.
    ''' </summary>
    Private Function BuildTextFormatFlagsForDraw() As TextFormatFlags
        Dim flags As TextFormatFlags = TextFormatFlags.NoPadding

        If Not UseMnemonic Then flags = flags Or TextFormatFlags.NoPrefix
        If AutoEllipsis Then flags = flags Or TextFormatFlags.EndEllipsis

        Dim s As String = If(Text, String.Empty)
        ' Text containing CR or LF, or with WordWrap on, is drawn as multi-line with edit-control
        ' line rules; anything else is forced onto one line.
        If IsMultiline(s) OrElse WordWrap Then
            flags = flags Or TextFormatFlags.TextBoxControl
            If WordWrap Then flags = flags Or TextFormatFlags.WordBreak
        Else
            flags = flags Or TextFormatFlags.SingleLine
        End If

        ' Alignment
        flags = flags Or ConvertAlignmentToTextFormatFlags(_textAlign)

        Return flags
    End Function

    ''' <summary>
    ''' Mirrors BuildTextFormatFlagsForDraw with DrawText bits, so both rendering paths break,
    ''' prefix, truncate and align the same way; calcRect adds DT_CALCRECT for measuring only.
    ''' </summary>
    Private Function BuildDrawTextFlags(ByVal s As String, ByVal calcRect As Boolean) As UInteger
        Dim flags As UInteger = 0

        Dim multi As Boolean = IsMultiline(s)

        If calcRect Then flags = flags Or DT_CALCRECT
        If Not UseMnemonic Then flags = flags Or DT_NOPREFIX
        If AutoEllipsis Then flags = flags Or DT_END_ELLIPSIS

        If multi OrElse WordWrap Then
            flags = flags Or DT_EDITCONTROL
            If WordWrap Then flags = flags Or DT_WORDBREAK
        Else
            flags = flags Or DT_SINGLELINE
        End If

        ' Horizontal alignment
        Select Case _textAlign
            ' DT_LEFT and DT_TOP are zero, so the left and top cases add nothing and leave the
            ' default.
            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                flags = flags Or DT_LEFT
            Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                flags = flags Or DT_CENTER
            ' Every remaining value, the three Right alignments or any other number, falls through
            ' to right alignment.
            Case Else
                flags = flags Or DT_RIGHT
        End Select

        ' Vertical alignment
        Select Case _textAlign
            Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight
                flags = flags Or DT_TOP
            Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                flags = flags Or DT_VCENTER
            ' As above, the three Bottom alignments and any other value fall through to bottom
            ' alignment.
            Case Else
                flags = flags Or DT_BOTTOM
        End Select

        Return flags
    End Function

    ''' <summary>
    ''' A lone CR or a lone LF is enough; for example "a" &amp; ChrW(10) &amp; "b" counts, while
    ''' null and empty strings do not.
    ''' </summary>
    Private Shared Function IsMultiline(ByVal s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        For i As Integer = 0 To s.Length - 1
            Dim ch As Char = s(i)
            If ch = ChrW(13) OrElse ch = ChrW(10) Then Return True
        Next
        Return False
    End Function

    Private Shared Function ConvertAlignmentToTextFormatFlags(ByVal a As ContentAlignment) As TextFormatFlags
        ' TextFormatFlags.Default is zero, so OR-ing it in for left or top alignment leaves the
        ' flags unchanged.
        Dim flags As TextFormatFlags = TextFormatFlags.Default

        ' Horizontal
        Select Case a
            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                flags = flags Or TextFormatFlags.Default
            Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                flags = flags Or TextFormatFlags.HorizontalCenter
            Case Else
                flags = flags Or TextFormatFlags.Right
        End Select

        ' Vertical
        Select Case a
            Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight
                flags = flags Or TextFormatFlags.Default
            Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                flags = flags Or TextFormatFlags.VerticalCenter
            Case Else
                flags = flags Or TextFormatFlags.Bottom
        End Select

        Return flags
    End Function

    ' -----------------------------------------------------------------------
    ' GDI Font cache
    ' -----------------------------------------------------------------------

    Private _hfontAliased As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Holds the signature of the font the cached HFONT was built from; an empty value means no
    ''' cache.
    ''' </summary>
    Private _lastFontSignature As String = ""

    ''' <summary>
    ''' Creates the aliased HFONT on first use and rebuilds it only when the font signature changes.
    ''' </summary>
    Private Sub EnsureAliasedFontCache()
        Dim f As Font = If(Font, Control.DefaultFont)
        Dim signature As String = GetFontSignature(f)

        ' A handle of zero does not count as cached, so a failed creation is retried on every
        ' later call.
        If signature = _lastFontSignature AndAlso _hfontAliased <> IntPtr.Zero Then
            Exit Sub
        End If

        ' Recreate/update
        InvalidateFontCache()
        _lastFontSignature = signature
        _hfontAliased = CreateAliasedHfontFromDotNetFont(f)
    End Sub

    Private Shared Function GetFontSignature(ByVal f As Font) As String
        Try
            ' Name, size in points to three decimals, style, unit and character set form the key;
            ' for example an 8.25pt regular font gives a key containing "|8.25|".
            Return f.Name & "|" & f.SizeInPoints.ToString("0.###") & "|" & CInt(f.Style).ToString() & "|" & CInt(f.Unit).ToString() & "|" & CInt(f.GdiCharSet).ToString()
        Catch
            ' On failure a new GUID is returned, so the key never matches and the cache is rebuilt
            ' each time.
            Return Guid.NewGuid().ToString()
        End Try
    End Function

    Private Shared Function CreateAliasedHfontFromDotNetFont(ByVal f As Font) As IntPtr
        ' Obtain LOGFONT from an HFONT created from the .NET font.
        Dim hFont As IntPtr = IntPtr.Zero
        Try
            ' ToHfont creates a temporary GDI font whose LOGFONT is copied; Finally deletes it, so
            ' the caller owns only the returned handle.
            hFont = f.ToHfont()
            Dim lf As LOGFONT = Nothing
            Dim cb As Integer = Marshal.SizeOf(GetType(LOGFONT))
            Dim got As Integer = GetObject(hFont, cb, lf)
            If got = 0 Then
                Return IntPtr.Zero
            End If

            ' Only the quality byte changes, so face, size, weight and other attributes stay
            ' identical to the managed font.
            lf.lfQuality = FontQuality.NONANTIALIASED_QUALITY
            Return CreateFontIndirect(lf)
        Catch
            Return IntPtr.Zero
        Finally
            If hFont <> IntPtr.Zero Then
                Try
                    DeleteObject(hFont)
                Catch
                    ' ignore
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Alpha is dropped; for example R 255, G 0, B 0 gives 255, and B 255 alone gives 255 shifted
    ''' left 16, that is 16711680.
    ''' </summary>
    Private Shared Function ColorToRgb(ByVal c As Color) As Integer
        ' GDI COLORREF is 0x00BBGGRR
        Return CInt(c.R) Or (CInt(c.G) << 8) Or (CInt(c.B) << 16)
    End Function

#Region "Windows GDI"

    ''' <summary>
    ''' Sequential Unicode layout with a 32-character inline face name matches the wide-character
    ''' LOGFONT that GetObject fills and CreateFontIndirect reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Private Structure LOGFONT
        Public lfHeight As Integer
        Public lfWidth As Integer
        Public lfEscapement As Integer
        Public lfOrientation As Integer
        Public lfWeight As Integer
        Public lfItalic As Byte
        Public lfUnderline As Byte
        Public lfStrikeOut As Byte
        Public lfCharSet As Byte
        Public lfOutPrecision As Byte
        Public lfClipPrecision As Byte
        Public lfQuality As Byte
        Public lfPitchAndFamily As Byte

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public lfFaceName As String
    End Structure

    ''' <summary>
    ''' Passed by reference to DrawTextW, so a DT_CALCRECT call can write the measured bounds back
    ''' into it.
    ''' </summary>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer

        Public Sub New(ByVal l As Integer, ByVal t As Integer, ByVal r As Integer, ByVal b As Integer)
            Left = l
            Top = t
            Right = r
            Bottom = b
        End Sub
    End Structure

    Private NotInheritable Class BkMode
        ''' <summary>
        ''' Transparent background mode lets DrawText leave the already painted background behind
        ''' the glyphs.
        ''' </summary>
        Public Const TRANSPARENT As Integer = 1
    End Class

    Private NotInheritable Class FontQuality
        ''' <summary>
        ''' Value stored into lfQuality to request glyphs without antialiasing.
        ''' </summary>
        Public Const NONANTIALIASED_QUALITY As Byte = 3
    End Class

    ''' <summary>
    ''' DrawText format bits below are combined by OR in BuildDrawTextFlags and DrawTextGdiAliased.
    ''' </summary>
    Private Const DT_LEFT As UInteger = &H0UI
    Private Const DT_CENTER As UInteger = &H1UI
    Private Const DT_RIGHT As UInteger = &H2UI

    Private Const DT_TOP As UInteger = &H0UI
    Private Const DT_VCENTER As UInteger = &H4UI
    Private Const DT_BOTTOM As UInteger = &H8UI

    Private Const DT_WORDBREAK As UInteger = &H10UI
    Private Const DT_SINGLELINE As UInteger = &H20UI

    Private Const DT_NOPREFIX As UInteger = &H800UI
    Private Const DT_END_ELLIPSIS As UInteger = &H8000UI

    Private Const DT_RTLREADING As UInteger = &H20000UI
    Private Const DT_EDITCONTROL As UInteger = &H2000UI
    Private Const DT_CALCRECT As UInteger = &H400UI

    ''' <summary>
    ''' Builds a GDI font from the edited LOGFONT; the handle is kept in the cache and freed by
    ''' DeleteObject in InvalidateFontCache.
    ''' </summary>
    <DllImport("gdi32.dll", CharSet:=CharSet.Unicode)> _
    Private Shared Function CreateFontIndirect(ByRef lplf As LOGFONT) As IntPtr
    End Function

    ''' <summary>
    ''' Frees the temporary and cached GDI fonts.
    ''' </summary>
    <DllImport("gdi32.dll")> _
    Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns the previously selected object so it can be selected back.
    ''' </summary>
    <DllImport("gdi32.dll")> _
    Private Shared Function SelectObject(ByVal hdc As IntPtr, ByVal hgdiobj As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")> _
    Private Shared Function SetTextColor(ByVal hdc As IntPtr, ByVal crColor As Integer) As Integer
    End Function

    <DllImport("gdi32.dll")> _
    Private Shared Function SetBkMode(ByVal hdc As IntPtr, ByVal mode As Integer) As Integer
    End Function

    ''' <summary>
    ''' The text length is passed explicitly as s.Length, so the whole string is drawn without
    ''' relying on a terminator.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Private Shared Function DrawTextW(ByVal hdc As IntPtr, ByVal lpStr As String, ByVal nCount As Integer, ByRef lpRect As RECT, ByVal uFormat As UInteger) As Integer
    End Function

    ''' <summary>
    ''' Returns the number of bytes written into the LOGFONT, or 0 on failure, which
    ''' CreateAliasedHfontFromDotNetFont treats as no font.
    ''' </summary>
    <DllImport("gdi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Private Shared Function GetObject(ByVal hgdiobj As IntPtr, ByVal cbBuffer As Integer, ByRef lpvObject As LOGFONT) As Integer
    End Function

#End Region

End Class
