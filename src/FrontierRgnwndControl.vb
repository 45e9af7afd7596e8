' A container control that draws itself as a word balloon: a rounded rectangle with an optional
' pointer, the "dip", on one side. Property setters store geometry and call MarkDirty, which flags
' the cached GDI region as stale, optionally recomputes Padding, and invalidates. The next
' OnPaintBackground calls EnsureRegionCached to rebuild the region, clip the window to it, and
' fill and frame it with GDI brushes. Controls added directly to the balloon are moved into an
' inner docked panel, so Padding keeps them clear of the border and dip. Children whose background
' looks like a default take the balloon colour.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Windows.Forms.Design

<Designer(GetType(FrontierRgnwndControlDesigner))>
<ToolboxItem(True)>
<ToolboxBitmap(GetType(FrontierRgnwndControl), "FrontierRgnwndControlIcon.bmp")>
<DesignerCategory("Code")>
Public Class FrontierRgnwndControl

    ''' <summary>
    ''' Pointer and Arrow build the same polygon in BuildDipPoints. None removes the dip from both
    ''' the region and the padding.
    ''' </summary>
    Public Enum DipStyleEnum
        None = 0
        Pointer = 1
        Arrow = 3
    End Enum

    ''' <summary>
    ''' None disables the dip the same way DipStyle None does; the Select Case blocks only act on
    ''' the four real sides.
    ''' </summary>
    Public Enum DipSideEnum
        None = -1
        Left = 0
        Right = 1
        Top = 2
        Bottom = 3
    End Enum

    ''' <summary>
    ''' Sequential layout lets an array of these marshal as the two-integer point array that
    ''' CreatePolygonRgn reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure WINPOINT
        Public X As Integer
        Public Y As Integer

        Public Sub New(xValue As Integer, yValue As Integer)
            Me.X = xValue
            Me.Y = yValue
        End Sub
    End Structure

    ''' <summary>
    ''' RGN_OR is the combine mode that unions the body and dip regions; ALTERNATE is the polygon
    ''' fill mode.
    ''' </summary>
    Private Const RGN_OR As Integer = 2
    Private Const ALTERNATE As Integer = 1
    ''' <summary>
    ''' Inner spacing on every side, to which UpdatePadding adds the border width and, on the dip
    ''' side, the dip height.
    ''' </summary>
    Private Const cxBalloonMargin As Integer = 8
    Private Const cyBalloonMargin As Integer = 8

    Private _balloonBackColor As Color = Color.FromArgb(254, 254, 224)
    Private _balloonBorderColor As Color = Color.Black
    Private _borderWidth As Integer = 1
    Private _cornerRadius As Integer = 14

    ''' <summary>
    ''' DipOffset moves the tip along its side from the body's centre; DipBaseShift moves the base
    ''' further from the tip, so a nonzero shift slants the pointer.
    ''' </summary>
    Private _dipStyle As DipStyleEnum = DipStyleEnum.Pointer
    Private _dipSide As DipSideEnum = DipSideEnum.Bottom
    Private _dipBaseWidth As Integer = 16
    Private _dipBaseShift As Integer = 0
    Private _dipHeight As Integer = 10
    Private _dipOffset As Integer = 0

    ''' <summary>
    ''' _cachedRgn is a GDI handle owned by this control and deleted before each rebuild;
    ''' _cachedSize and _cacheDirty decide whether EnsureRegionCached must rebuild.
    ''' </summary>
    Private _cachedRgn As IntPtr = IntPtr.Zero
    Private _cachedSize As Size = Size.Empty
    Private _cacheDirty As Boolean = True

    ''' <summary>
    ''' Docked to fill the balloon, so the balloon's Padding is what keeps its children inside the
    ''' body.
    ''' </summary>
    Friend ReadOnly _contentPanel As New Panel()

    <DllImport("gdi32.dll", SetLastError:=True)>
    Private Shared Function CreateRoundRectRgn(nLeftRect As Integer, nTopRect As Integer, nRightRect As Integer, nBottomRect As Integer, nWidthEllipse As Integer, nHeightEllipse As Integer) As IntPtr
    End Function

    <DllImport("gdi32.dll", SetLastError:=True)>
    Private Shared Function CreatePolygonRgn(lppt() As WINPOINT, cPoints As Integer, fnPolyFillMode As Integer) As IntPtr
    End Function

    <DllImport("gdi32.dll", SetLastError:=True)>
    Private Shared Function CombineRgn(hrgnDest As IntPtr, hrgnSrc1 As IntPtr, hrgnSrc2 As IntPtr, fnCombineMode As Integer) As Integer
    End Function

    <DllImport("gdi32.dll", SetLastError:=True)>
    Private Shared Function FillRgn(hdc As IntPtr, hrgn As IntPtr, hbr As IntPtr) As Boolean
    End Function

    <DllImport("gdi32.dll", SetLastError:=True)>
    Private Shared Function FrameRgn(hdc As IntPtr, hrgn As IntPtr, hbr As IntPtr, nWidth As Integer, nHeight As Integer) As Boolean
    End Function

    <DllImport("gdi32.dll", SetLastError:=True)>
    Private Shared Function CreateSolidBrush(crColor As Integer) As IntPtr
    End Function

    <DllImport("gdi32.dll", SetLastError:=True)>
    Private Shared Function DeleteObject(hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Packs a COLORREF as 0x00BBGGRR and drops alpha. For example, (254, 254, 224) gives 0xE0FEFE.
    ''' </summary>
    Private Shared Function RGB(c As Color) As Integer
        Return (CInt(c.R) And &HFF) Or
               ((CInt(c.G) And &HFF) << 8) Or
               ((CInt(c.B) And &HFF) << 16)
    End Function

    <Category("Word Balloon")>
    Public Property BalloonBackColor() As Color
        Get
            Return _balloonBackColor
        End Get
        Set(value As Color)
            ' Children still in the old balloon colour took it as a default, so they follow.
            For Each c As Control In _contentPanel.Controls
                If c.BackColor = _balloonBackColor Then c.BackColor = value
            Next
            ' Stored only after the loop, which needs the old value to recognise the children that
            ' followed it.
            _balloonBackColor = value
            ' Also gives the balloon colour to children still on system defaults or Transparent.
            ApplyChildColors()
            Invalidate()
        End Set
    End Property

    <Category("Word Balloon")>
    Public Property BalloonBorderColor() As Color
        Get
            Return _balloonBorderColor
        End Get
        Set(value As Color)
            _balloonBorderColor = value
            Invalidate()
        End Set
    End Property

    <Category("Word Balloon")>
    Public Property BorderWidth() As Integer
        Get
            Return _borderWidth
        End Get
        Set(value As Integer)
            ' At least 1 because this value is both the FrameRgn stroke size and part of every
            ' side's padding.
            _borderWidth = Math.Max(1, value)
            MarkDirty(ensurePadding:=True)
        End Set
    End Property

    <Category("Word Balloon")>
    Public Property CornerRadius() As Integer
        Get
            Return _cornerRadius
        End Get
        Set(value As Integer)
            ' Radius does not enter Padding, so only the region is rebuilt. A radius of 0 still
            ' yields a diameter of 1 in EnsureRegionCached.
            _cornerRadius = Math.Max(0, value)
            MarkDirty(ensurePadding:=False)
        End Set
    End Property

    <Category("Word Balloon")>
    Public Property DipStyle() As DipStyleEnum
        Get
            Return _dipStyle
        End Get
        Set(value As DipStyleEnum)
            ' Style, side and height all change whether and where the dip's padding applies, so
            ' padding is recomputed.
            _dipStyle = value
            MarkDirty(ensurePadding:=True)
        End Set
    End Property

    <Category("Word Balloon")>
    Public Property DipSide() As DipSideEnum
        Get
            Return _dipSide
        End Get
        Set(value As DipSideEnum)
            _dipSide = value
            MarkDirty(ensurePadding:=True)
        End Set
    End Property

    <Category("Word Balloon")>
    Public Property DipBaseWidth() As Integer
        Get
            Return _dipBaseWidth
        End Get
        Set(value As Integer)
            ' Minimum 6 keeps half the base at least 3, matching the floor applied in
            ' BuildDipPoints.
            _dipBaseWidth = Math.Max(6, value)
            MarkDirty(ensurePadding:=False)
        End Set
    End Property

    <Category("Word Balloon")>
    Public Property DipBaseShift() As Integer
        Get
            Return _dipBaseShift
        End Get
        Set(value As Integer)
            ' Left unbounded here; BuildDipPoints clamps the resulting base centre.
            _dipBaseShift = value
            MarkDirty(ensurePadding:=False)
        End Set
    End Property

    <Category("Word Balloon")>
    Public Property DipHeight() As Integer
        Get
            Return _dipHeight
        End Get
        Set(value As Integer)
            ' Zero is allowed and turns the dip off, exactly as DipStyle None does.
            _dipHeight = Math.Max(0, value)
            MarkDirty(ensurePadding:=True)
        End Set
    End Property

    <Category("Word Balloon")>
    Public Property DipOffset() As Integer
        Get
            Return _dipOffset
        End Get
        Set(value As Integer)
            ' Any value is accepted; BuildDipPoints clamps the tip so it stays clear of the
            ' rounded corners.
            _dipOffset = value
            MarkDirty(ensurePadding:=False)
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
    <Category("Layout")>
    Public ReadOnly Property ContentPanel() As Panel
        Get
            Return _contentPanel
        End Get
    End Property

    Public Sub New()
        ' With UserPaint and AllPaintingInWmPaint, the balloon shape is painted in
        ' OnPaintBackground. ResizeRedraw repaints the whole control after a resize.
        SetStyle(ControlStyles.ContainerControl Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer,
                 True)

        BackColor = Color.Transparent

        If Not DesignMode Then
            ' Gives a 260 by 120 balloon when the control has no positive size yet.
            If Size.Width <= 0 OrElse Size.Height <= 0 Then
                Size = New Size(260, 120)
            End If
        End If

        _contentPanel.BackColor = Color.Transparent
        _contentPanel.BorderStyle = BorderStyle.None
        _contentPanel.Margin = Padding.Empty
        _contentPanel.Dock = DockStyle.Fill

        ' Adding the panel raises OnControlAdded, which returns early for _contentPanel, so the
        ' panel itself is never redirected.
        Controls.Add(_contentPanel)
        _contentPanel.BringToFront()

        ' With the defaults (bottom dip 10, margin 8, border 1), padding becomes 9 on the left,
        ' top and right and 19 at the bottom.
        UpdatePadding()
    End Sub

    ''' <summary>
    ''' Redirects controls dropped onto the balloon into the content panel, so they sit inside the
    ''' padded body.
    ''' </summary>
    Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
        MyBase.OnControlAdded(e)

        If e.Control Is Nothing Then Return
        If e.Control Is _contentPanel Then Return

        ' Removing the control here and adding it to the panel raises the panel's event, not this
        ' one, so the redirect does not recurse.
        If e.Control.Parent Is Me Then
            Controls.Remove(e.Control)
            _contentPanel.Controls.Add(e.Control)
        End If

        ' Runs whether or not the control was moved, so defaults are recoloured either way.
        ApplyChildDefaultBackColor(e.Control)
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' Keeps the panel's own Visible flag in step with the balloon's.
        _contentPanel.Visible = Visible
    End Sub

    ''' <summary>
    ''' The base method is not called; only the balloon region is painted, and the window region
    ''' clips the rest.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
        EnsureRegionCached()

        ' Zero means the control is under 4 pixels or region creation failed, so nothing is
        ' painted.
        If _cachedRgn = IntPtr.Zero Then Return

        ' No Graphics drawing may happen until ReleaseHdc, which the outer Finally guarantees even
        ' if a GDI call throws.
        Dim hdc As IntPtr = pevent.Graphics.GetHdc()

        Try
            ' Brushes are created on each paint and deleted in the inner Finally; a zero handle
            ' from a failed creation is not deleted.
            Dim backBrush As IntPtr = CreateSolidBrush(RGB(_balloonBackColor))
            Dim borderBrush As IntPtr = CreateSolidBrush(RGB(_balloonBorderColor))

            Try
                FillRgn(hdc, _cachedRgn, backBrush)
                FrameRgn(hdc, _cachedRgn, borderBrush, _borderWidth, _borderWidth)
            Finally
                If backBrush <> IntPtr.Zero Then DeleteObject(backBrush)
                If borderBrush <> IntPtr.Zero Then DeleteObject(borderBrush)
            End Try
        Finally
            pevent.Graphics.ReleaseHdc(hdc)
        End Try
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' Rebuilds the balloon region only when needed, caches the handle for painting, and installs a
    ''' copy as the window Region.
    ''' </summary>
    Private Sub EnsureRegionCached()
        ' All three must hold to reuse the cache: not marked dirty, a handle exists, and the
        ' client size is unchanged.
        If Not _cacheDirty AndAlso _cachedRgn <> IntPtr.Zero AndAlso _cachedSize = ClientSize Then
            Return
        End If

        ' Recorded before building, so a too-small or failed build still clears the flag; with no
        ' handle cached, the next call retries anyway.
        _cachedSize = ClientSize
        _cacheDirty = False

        If _cachedRgn <> IntPtr.Zero Then
            DeleteObject(_cachedRgn)
            _cachedRgn = IntPtr.Zero
        End If

        ' A tiny control gets no clipping region and no handle, so OnPaintBackground draws
        ' nothing.
        If Width < 4 OrElse Height < 4 Then
            Region = Nothing
            Return
        End If

        ' Same test as in UpdatePadding; the two must agree, or the padding and the drawn shape
        ' will disagree.
        Dim hasDip As Boolean = (_dipStyle <> DipStyleEnum.None) AndAlso
                                (_dipSide <> DipSideEnum.None) AndAlso
                                (_dipHeight > 0)

        ' For example, a 260 by 120 control with a bottom dip of 10 gives a body of 0, 0, 260,
        ' 110.
        Dim bodyL As Integer = 0
        Dim bodyT As Integer = 0
        Dim bodyR As Integer = Width
        Dim bodyB As Integer = Height

        If hasDip Then
            Select Case _dipSide
                Case DipSideEnum.Bottom
                    bodyB -= _dipHeight
                Case DipSideEnum.Top
                    bodyT += _dipHeight
                Case DipSideEnum.Left
                    bodyL += _dipHeight
                Case DipSideEnum.Right
                    bodyR -= _dipHeight
            End Select
        End If

        ' The diameter is twice the radius, so the default 14 gives 28; a radius of 0 gives 1,
        ' which makes near-square corners.
        Dim d As Integer = Math.Max(1, _cornerRadius * 2)
        Dim hrgnBody As IntPtr = CreateRoundRectRgn(bodyL, bodyT, bodyR, bodyB, d, d)

        If hrgnBody = IntPtr.Zero Then
            Region = Nothing
            Return
        End If

        Dim hrgnCombined As IntPtr = hrgnBody

        ' Both dip styles share one polygon. If the polygon region fails, the body alone is used.
        If hasDip AndAlso (_dipStyle = DipStyleEnum.Pointer OrElse _dipStyle = DipStyleEnum.Arrow) Then
            Dim dipPoints As WINPOINT() = BuildDipPoints(bodyL, bodyT, bodyR, bodyB)
            Dim hrgnDip As IntPtr = CreatePolygonRgn(dipPoints, dipPoints.Length, ALTERNATE)

            If hrgnDip <> IntPtr.Zero Then
                ' CombineRgn needs an existing destination handle, so a 1 by 1 region is created
                ' only for the union to overwrite.
                Dim hrgnUnion As IntPtr = CreateRoundRectRgn(0, 0, 1, 1, 1, 1)
                CombineRgn(hrgnUnion, hrgnBody, hrgnDip, RGN_OR)

                ' Only the union is kept; both source handles are deleted here.
                DeleteObject(hrgnBody)
                DeleteObject(hrgnDip)

                hrgnCombined = hrgnUnion
            End If
        End If

        ' The cache keeps this handle for painting, while the window receives a separate Region
        ' object.
        _cachedRgn = hrgnCombined

        ' The Using block disposes the temporary wrapper; its clone is what the window keeps.
        Using rgn As Region = Region.FromHrgn(_cachedRgn)
            Region = rgn.Clone()
        End Using
    End Sub

    ''' <summary>
    ''' Returns seven points: the base corners, short shoulders tipOff along the base, two points
    ''' one pixel short of the tip, and the tip. For a 260 by 110 bottom body with radius 14 and
    ''' base 16, the points are (122,109) (124,109) (128,118) (130,119) (132,118) (136,109)
    ''' (138,109).
    ''' </summary>
    Private Function BuildDipPoints(bodyL As Integer, bodyT As Integer, bodyR As Integer, bodyB As Integer) As WINPOINT()
        Dim halfBase As Integer = Math.Max(3, _dipBaseWidth \ 2)
        Dim tipOff As Integer = 2

        If _dipSide = DipSideEnum.Bottom OrElse _dipSide = DipSideEnum.Top Then
            Dim idealCenterX As Integer = ((bodyL + bodyR) \ 2) + _dipOffset
            Dim idealBaseCenterX As Integer = idealCenterX + _dipBaseShift

            ' The tip and base centres are kept a radius plus half a base away from each end, so
            ' the base never lands on a rounded corner.
            Dim minX As Integer = bodyL + _cornerRadius + halfBase
            Dim maxX As Integer = bodyR - _cornerRadius - halfBase

            Dim centerX As Integer = Clamp(idealCenterX, minX, maxX)
            Dim baseCenterX As Integer = Clamp(idealBaseCenterX, minX, maxX)

            Dim baseLX As Integer = baseCenterX - halfBase
            Dim baseRX As Integer = baseCenterX + halfBase

            If _dipSide = DipSideEnum.Bottom Then
                ' The base sits one pixel inside the body's bottom edge, so the union has no gap
                ' between body and dip.
                Dim baseY As Integer = bodyB - 1
                Dim tipY As Integer = baseY + _dipHeight

                Return New WINPOINT() {
                    New WINPOINT(baseLX, baseY),
                    New WINPOINT(baseLX + tipOff, baseY),
                    New WINPOINT(centerX - tipOff, tipY - 1),
                    New WINPOINT(centerX, tipY),
                    New WINPOINT(centerX + tipOff, tipY - 1),
                    New WINPOINT(baseRX - tipOff, baseY),
                    New WINPOINT(baseRX, baseY)
                }
            Else
                ' This mirrors the bottom case, with the tip dipHeight above the body's top edge.
                Dim baseY As Integer = bodyT
                Dim tipY As Integer = baseY - _dipHeight

                Return New WINPOINT() {
                    New WINPOINT(baseRX, baseY),
                    New WINPOINT(baseRX - tipOff, baseY),
                    New WINPOINT(centerX + tipOff, tipY + 1),
                    New WINPOINT(centerX, tipY),
                    New WINPOINT(centerX - tipOff, tipY + 1),
                    New WINPOINT(baseLX + tipOff, baseY),
                    New WINPOINT(baseLX, baseY)
                }
            End If
        Else
            ' The left and right sides repeat the same clamping along Y.
            Dim idealCenterY As Integer = ((bodyT + bodyB) \ 2) + _dipOffset
            Dim idealBaseCenterY As Integer = idealCenterY + _dipBaseShift

            Dim minY As Integer = bodyT + _cornerRadius + halfBase
            Dim maxY As Integer = bodyB - _cornerRadius - halfBase

            Dim centerY As Integer = Clamp(idealCenterY, minY, maxY)
            Dim baseCenterY As Integer = Clamp(idealBaseCenterY, minY, maxY)

            Dim baseTY As Integer = baseCenterY - halfBase
            Dim baseBY As Integer = baseCenterY + halfBase

            If _dipSide = DipSideEnum.Right Then
                ' Like the bottom case, the base starts one pixel inside the body's right edge.
                Dim baseX As Integer = bodyR - 1
                Dim tipX As Integer = baseX + _dipHeight

                Return New WINPOINT() {
                    New WINPOINT(baseX, baseTY),
                    New WINPOINT(baseX, baseTY + tipOff),
                    New WINPOINT(tipX - 1, centerY - tipOff),
                    New WINPOINT(tipX, centerY),
                    New WINPOINT(tipX - 1, centerY + tipOff),
                    New WINPOINT(baseX, baseBY - tipOff),
                    New WINPOINT(baseX, baseBY)
                }
            Else
                Dim baseX As Integer = bodyL
                Dim tipX As Integer = baseX - _dipHeight

                Return New WINPOINT() {
                    New WINPOINT(baseX, baseBY),
                    New WINPOINT(baseX, baseBY - tipOff),
                    New WINPOINT(tipX + 1, centerY + tipOff),
                    New WINPOINT(tipX, centerY),
                    New WINPOINT(tipX + 1, centerY - tipOff),
                    New WINPOINT(baseX, baseTY + tipOff),
                    New WINPOINT(baseX, baseTY)
                }
            End If
        End If
    End Function

    ''' <summary>
    ''' When lo exceeds hi, as on a body too short for the dip, values below lo return lo and
    ''' everything else returns hi.
    ''' </summary>
    Private Shared Function Clamp(v As Integer, lo As Integer, hi As Integer) As Integer
        If v < lo Then Return lo
        If v > hi Then Return hi
        Return v
    End Function

    ''' <summary>
    ''' Sizes the balloon's padding so the docked content panel fits inside the body, clear of the
    ''' border and the dip.
    ''' </summary>
    Private Sub UpdatePadding()
        Dim padLeft As Integer = cxBalloonMargin
        Dim padTop As Integer = cyBalloonMargin
        Dim padRight As Integer = cxBalloonMargin
        Dim padBottom As Integer = cyBalloonMargin

        Dim hasDip As Boolean = (_dipStyle <> DipStyleEnum.None) AndAlso
                                (_dipSide <> DipSideEnum.None) AndAlso
                                (_dipHeight > 0)

        If hasDip Then
            Select Case _dipSide
                Case DipSideEnum.Left : padLeft += _dipHeight
                Case DipSideEnum.Right : padRight += _dipHeight
                Case DipSideEnum.Top : padTop += _dipHeight
                Case DipSideEnum.Bottom : padBottom += _dipHeight
            End Select
        End If

        ' The border width is added on every side because FrameRgn uses it for both stroke
        ' dimensions.
        padLeft += _borderWidth
        padTop += _borderWidth
        padRight += _borderWidth
        padBottom += _borderWidth

        Padding = New Padding(padLeft, padTop, padRight, padBottom)
    End Sub

    ''' <summary>
    ''' Treats empty, the control default, SystemColors.Control and Transparent as "not chosen"; any
    ''' other colour set explicitly is left alone.
    ''' </summary>
    Private Sub ApplyChildDefaultBackColor(c As Control)
        If c Is Nothing Then Return

        Dim apply As Boolean =
            (c.BackColor = Color.Empty) OrElse
            (c.BackColor = DefaultBackColor) OrElse
            (c.BackColor = SystemColors.Control) OrElse
            (c.BackColor = Color.Transparent)

        If apply Then
            c.BackColor = _balloonBackColor
        End If
    End Sub

    Private Sub ApplyChildColors()
        For Each c As Control In _contentPanel.Controls
            ApplyChildDefaultBackColor(c)
        Next
    End Sub

    ''' <summary>
    ''' Padding does not depend on size, so only the region is marked stale.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        MarkDirty(ensurePadding:=False)
    End Sub

    ''' <summary>
    ''' Every geometry change goes through here; the region itself is rebuilt lazily on the next
    ''' paint.
    ''' </summary>
    Private Sub MarkDirty(Optional ensurePadding As Boolean = False)
        _cacheDirty = True

        If ensurePadding Then
            UpdatePadding()
        End If

        Invalidate()
    End Sub

End Class
