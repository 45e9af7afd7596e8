' Draws a horizontal or vertical trackbar from three embedded images: an end cap, a tiled middle
' section and a thumb, with plain drawn shapes used for any image that is missing. The value
' always stays within Minimum to Maximum. Mouse presses, drags and keys all pass through SetValue,
' which clamps the value and raises ValueChanged only when it actually changes. The track is inset
' by half a thumb at each end, and the same track rectangle is used to place the thumb and to turn
' pointer positions back into values. The background follows the parent's BackColor until
' BackColor is set from outside the control.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

<DesignerCategory("Code")>
<ToolboxItem(True)>
<ToolboxBitmap(GetType(FrontierScrollbarControl), "FrontierTrackbarControl.bmp")>
<DefaultEvent("ValueChanged")>
Public Class FrontierScrollbarControl
    Inherits UserControl

#Region "Public Enums"
    Public Enum FrontierBobScrollbarOrientation
        Horizontal = 0
        Vertical = 1
    End Enum
#End Region

#Region "Private Constants"
    ''' <summary>
    ''' Pale default background; OnParentChanged replaces it with the parent's colour unless
    ''' BackColor has been set from outside first.
    ''' </summary>
    Private Shared ReadOnly BobDefaultBackColor As Color = Color.FromArgb(255, 255, 204)
#End Region

#Region "Private Member Variables"
    ''' <summary>
    ''' Setters and SetValue keep _minimum &lt;= _value &lt;= _maximum.
    ''' </summary>
    Private _minimum As Integer = 0
    Private _maximum As Integer = 100
    Private _value As Integer = 0

    Private _orientation As FrontierBobScrollbarOrientation = FrontierBobScrollbarOrientation.Horizontal

    ''' <summary>
    ''' Clones owned by this control and released through SafeDispose; Nothing in any of them
    ''' switches painting to the fallback shapes.
    ''' </summary>
    Private _trackEnd As Image
    Private _trackMiddle As Image
    Private _thumb As Image

    ''' <summary>
    ''' A press on the thumb or on the track both start a drag. _dragOffset is the distance along
    ''' the axis from the thumb's leading edge to the grab point, subtracted in
    ''' ValueFromMouseLocation so the thumb does not jump under the pointer.
    ''' </summary>
    Private _dragging As Boolean = False
    Private _dragOffset As Integer = 0

    ''' <summary>
    ''' _userBackColorSet becomes True on any BackColor change not bracketed by
    ''' _internalBackColorChange, and nothing here sets it back, so from then on the parent's colour
    ''' is never copied again.
    ''' </summary>
    Private _snapBackColorToParent As Boolean = True
    Private _userBackColorSet As Boolean = False
    Private _internalBackColorChange As Boolean = False
    ''' <summary>The parent whose BackColorChanged is hooked, so a move unhooks it.</summary>
    Private _hookedParent As Control = Nothing

    ''' <summary>
    ''' Setters keep both steps at 1 or more.
    ''' </summary>
    Private _smallChange As Integer = 1
    Private _largeChange As Integer = 10
#End Region

#Region "Public Events"
    ''' <summary>
    ''' Raised only from SetValue; the Minimum and Maximum setters clamp _value directly and raise
    ''' nothing.
    ''' </summary>
    Public Event ValueChanged As EventHandler
#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()

        ' UserPaint with AllPaintingInWmPaint and OptimizedDoubleBuffer leaves all drawing to
        ' OnPaint, double buffered; ResizeRedraw repaints on every resize; Selectable lets the
        ' control take focus for OnKeyDown.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)

        TabStop = True
        Cursor = Cursors.Hand
        Size = New Size(160, 24)
        MinimumSize = New Size(24, 24)
        Margin = New Padding(0)

        ' The flag brackets this write so OnBackColorChanged does not count the default as a
        ' colour set from outside.
        _internalBackColorChange = True
        BackColor = BobDefaultBackColor
        _internalBackColorChange = False
        _userBackColorSet = False

        If ForeColor = SystemColors.ControlText Then
            ForeColor = Color.Black
        End If

        ' Images are loaded before sizing, and ApplyRecommendedSize then replaces the 24x24
        ' minimum set above with the orientation's own minimum.
        ReloadImagesFromResources()
        ApplyRecommendedSize()
    End Sub
#End Region

#Region "Properties"
    <Category("Behavior"), Description("Minimum value of the trackbar.")>
    Public Property Minimum As Integer
        Get
            Return _minimum
        End Get
        Set(value As Integer)
            ' Raising Minimum above Maximum pulls Maximum up with it. For example, Minimum 50 with
            ' Maximum 40 and value 10 gives Maximum 50 and value 50, and no ValueChanged is
            ' raised.
            _minimum = value

            If _maximum < _minimum Then
                _maximum = _minimum
            End If

            If _value < _minimum Then
                _value = _minimum
            End If

            If _value > _maximum Then
                _value = _maximum
            End If

            Invalidate()
        End Set
    End Property

    <Category("Behavior"), Description("Maximum value of the trackbar.")>
    Public Property Maximum As Integer
        Get
            Return _maximum
        End Get
        Set(value As Integer)
            ' Mirror of the Minimum setter: lowering Maximum below Minimum drags Minimum down with
            ' it, then the value is clamped into the new range.
            _maximum = value

            If _minimum > _maximum Then
                _minimum = _maximum
            End If

            If _value < _minimum Then
                _value = _minimum
            End If

            If _value > _maximum Then
                _value = _maximum
            End If

            Invalidate()
        End Set
    End Property

    <Category("Behavior"), Description("Current value of the trackbar.")>
    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(value As Integer)
            ' Goes through SetValue, so 150 with Maximum 100 stores 100, and ValueChanged fires
            ' only if the stored value differs.
            SetValue(value, True)
        End Set
    End Property

    <Category("Behavior"), Description("Small keyboard movement amount.")>
    Public Property SmallChange As Integer
        Get
            Return _smallChange
        End Get
        Set(value As Integer)
            ' Zero or negative input becomes 1, so each arrow key moves the value unless it is
            ' already at an end.
            _smallChange = Math.Max(1, value)
        End Set
    End Property

    <Category("Behavior"), Description("Large keyboard movement amount.")>
    Public Property LargeChange As Integer
        Get
            Return _largeChange
        End Get
        Set(value As Integer)
            _largeChange = Math.Max(1, value)
        End Set
    End Property

    <Category("Appearance"), Description("Horizontal or vertical orientation.")>
    Public Property Orientation As FrontierBobScrollbarOrientation
        Get
            Return _orientation
        End Get
        Set(value As FrontierBobScrollbarOrientation)
            ' The early return skips resizing when nothing changes. A real switch reshapes the
            ' control, for example 160x24 horizontal becomes 24x160 vertical: the height of 24 is
            ' under 80 so it becomes 160, and the width of 160 is over 32 so it becomes 24.
            If _orientation = value Then
                Return
            End If

            _orientation = value
            ApplyRecommendedSize()
            Invalidate()
        End Set
    End Property

    <Category("Appearance"), Description("If True, and if BackColor was not explicitly set, the control snaps to parent BackColor.")>
    Public Property SnapBackColorToParent As Boolean
        Get
            Return _snapBackColorToParent
        End Get
        Set(value As Boolean)
            _snapBackColorToParent = value

            ' Turning this on copies the parent colour at once, but only while BackColor has not
            ' been set from outside; turning it off leaves the current colour in place.
            If value Then
                ApplyParentBackColorIfApplicable()
            End If
        End Set
    End Property

    <Category("Appearance"), Description("Reloads trackbar images from embedded resources.")>
    Public Sub ReloadImagesFromResources()
        ' Previous clones are disposed and nulled first, so reloading repeatedly leaks nothing.
        SafeDispose(_trackEnd)
        SafeDispose(_trackMiddle)
        SafeDispose(_thumb)

        ' CloneImage yields Nothing when cloning fails, which sends painting to the fallback track
        ' or thumb.
        _trackEnd = CloneImage(My.Resources.trackbarendcanbemirrored)
        _trackMiddle = CloneImage(My.Resources.trackbarmiddle)
        _thumb = CloneImage(My.Resources.trackbarpiecethatyoudrag)

        Invalidate()
    End Sub

    ''' <summary>
    ''' Releases the image clones; exceptions are swallowed and the fields end up Nothing through
    ''' SafeDispose.
    ''' </summary>
    Friend Sub CleanupManaged()
        Try
            SafeDispose(_trackEnd)
            SafeDispose(_trackMiddle)
            SafeDispose(_thumb)
        Catch
        End Try
    End Sub
#End Region

#Region "Overrides"
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' Fills the whole client area with BackColor, so the background comes entirely from this
        ' method.
        Using b As New SolidBrush(BackColor)
            e.Graphics.FillRectangle(b, ClientRectangle)
        End Using

        ' Nearest neighbour sampling with half-pixel offset and no antialiasing keeps the images'
        ' pixels hard-edged, without blending.
        e.Graphics.InterpolationMode = InterpolationMode.NearestNeighbor
        e.Graphics.PixelOffsetMode = PixelOffsetMode.Half
        e.Graphics.SmoothingMode = SmoothingMode.None

        If _orientation = FrontierBobScrollbarOrientation.Horizontal Then
            DrawHorizontal(e.Graphics)
        Else
            DrawVertical(e.Graphics)
        End If
    End Sub

    Private Sub DrawHorizontal(g As Graphics)
        Dim trackRect As Rectangle = GetHorizontalTrackRect()
        Dim thumbRect As Rectangle = GetThumbRect()

        ' The track is drawn first so the thumb is painted on top of it.
        DrawHorizontalTrack(g, trackRect)

        If _thumb IsNot Nothing Then
            g.DrawImage(_thumb, thumbRect)
        Else
            DrawFallbackThumb(g, thumbRect)
        End If
    End Sub

    Private Sub DrawVertical(g As Graphics)
        Dim trackRect As Rectangle = GetVerticalTrackRect()
        Dim thumbRect As Rectangle = GetThumbRect()

        DrawVerticalTrack(g, trackRect)

        If _thumb IsNot Nothing Then
            g.DrawImage(_thumb, thumbRect)
        Else
            DrawFallbackThumb(g, thumbRect)
        End If
    End Sub

    Private Sub DrawHorizontalTrack(g As Graphics, trackRect As Rectangle)
        If trackRect.Width <= 0 OrElse trackRect.Height <= 0 Then
            Return
        End If

        If _trackEnd Is Nothing OrElse _trackMiddle Is Nothing Then
            DrawFallbackTrack(g, trackRect)
            Return
        End If

        ' Caps are drawn at their own pixel size, with the left cap at the left end and a mirrored
        ' copy at the right end. The middle is tiled between them, for example a 149-wide track
        ' with 5-wide caps leaves a middle 139 wide. A track narrower than two caps gets a middle
        ' of width 0 and the caps overlap.
        Dim capW As Integer = _trackEnd.Width
        Dim capH As Integer = _trackEnd.Height
        Dim y As Integer = trackRect.Top + ((trackRect.Height - capH) \ 2)

        Dim leftRect As New Rectangle(trackRect.Left, y, capW, capH)
        Dim rightRect As New Rectangle(trackRect.Right - capW, y, capW, capH)
        Dim middleRect As New Rectangle(leftRect.Right, y, Math.Max(0, rightRect.Left - leftRect.Right), capH)

        g.DrawImage(_trackEnd, leftRect)

        ' A fresh mirrored clone is made on every paint and disposed as soon as it is drawn.
        Using mirrored As Image = MirrorImage(_trackEnd)
            g.DrawImage(mirrored, rightRect)
        End Using

        TileImage(g, _trackMiddle, middleRect)
    End Sub

    Private Sub DrawVerticalTrack(g As Graphics, trackRect As Rectangle)
        If trackRect.Width <= 0 OrElse trackRect.Height <= 0 Then
            Return
        End If

        If _trackEnd Is Nothing OrElse _trackMiddle Is Nothing Then
            DrawFallbackTrack(g, trackRect)
            Return
        End If

        ' Three rotated clones are built on every paint and disposed at the end of the Using
        ' block. Rotating 90 degrees moves the cap's left edge to the top, and rotating 270
        ' degrees moves it to the bottom, which matches the mirrored right cap of the horizontal
        ' track.
        Using topCapVert As Image = RotateImage(_trackEnd, RotateFlipType.Rotate90FlipNone),
              bottomCapVert As Image = RotateImage(_trackEnd, RotateFlipType.Rotate270FlipNone),
              middleVert As Image = RotateImage(_trackMiddle, RotateFlipType.Rotate90FlipNone)

            ' After rotation the cap's width is the original image height, which is also the
            ' vertical track's width, so x lands on trackRect.Left.
            Dim capW As Integer = topCapVert.Width
            Dim capH As Integer = topCapVert.Height
            Dim x As Integer = trackRect.Left + ((trackRect.Width - capW) \ 2)

            Dim topRect As New Rectangle(x, trackRect.Top, capW, capH)
            Dim bottomRect As New Rectangle(x, trackRect.Bottom - capH, capW, capH)
            Dim middleRect As New Rectangle(x, topRect.Bottom, capW, Math.Max(0, bottomRect.Top - topRect.Bottom))

            g.DrawImage(topCapVert, topRect)
            g.DrawImage(bottomCapVert, bottomRect)
            TileImage(g, middleVert, middleRect)
        End Using
    End Sub

    Private Sub TileImage(g As Graphics, img As Image, targetRect As Rectangle)
        If img Is Nothing Then
            Return
        End If

        If targetRect.Width <= 0 OrElse targetRect.Height <= 0 Then
            Return
        End If

        ' Tiles step by the image size. The last tile in each row or column draws only the
        ' top-left part of the source, cut down to the space left, rather than scaling it, for
        ' example 139 pixels of a 4-wide tile give 34 full tiles and one 3 pixels wide.
        For y As Integer = targetRect.Top To targetRect.Bottom - 1 Step img.Height
            For x As Integer = targetRect.Left To targetRect.Right - 1 Step img.Width
                Dim w As Integer = Math.Min(img.Width, targetRect.Right - x)
                Dim h As Integer = Math.Min(img.Height, targetRect.Bottom - y)

                Dim destRect As New Rectangle(x, y, w, h)
                Dim srcRect As New Rectangle(0, 0, w, h)

                g.DrawImage(img, destRect, srcRect, GraphicsUnit.Pixel)
            Next
        Next
    End Sub

    Private Sub DrawFallbackTrack(g As Graphics, rect As Rectangle)
        Using p As New Pen(Color.Black)
            ' One-pixel black line across the vertical middle of the track rectangle.
            g.DrawLine(p, rect.Left, rect.Top + (rect.Height \ 2), rect.Right, rect.Top + (rect.Height \ 2))
        End Using
    End Sub

    Private Sub DrawFallbackThumb(g As Graphics, rect As Rectangle)
        Using b As New SolidBrush(Color.Yellow)
            g.FillRectangle(b, rect)
        End Using

        Using p As New Pen(Color.Black)
            g.DrawRectangle(p, rect)
        End Using
    End Sub
#End Region

#Region "Thumb Geometry"
    ''' <summary>
    ''' Without an image the thumb is 11x19, turned sideways for vertical. With an image, vertical
    ''' uses the image's width and height swapped, and the image is drawn scaled into that box.
    ''' </summary>
    Private Function GetThumbSize() As Size
        If _thumb Is Nothing Then
            If _orientation = FrontierBobScrollbarOrientation.Horizontal Then
                Return New Size(11, 19)
            Else
                Return New Size(19, 11)
            End If
        End If

        If _orientation = FrontierBobScrollbarOrientation.Horizontal Then
            Return _thumb.Size
        End If

        Return New Size(_thumb.Height, _thumb.Width)
    End Function

    Private Function GetHorizontalTrackRect() As Rectangle
        ' 7 stands in for the cap height when there is no cap image. The track starts half a thumb
        ' in and is one thumb shorter than the client width, so the thumb centred on either end
        ' stays inside. With client 160x24 and an 11x19 thumb this gives x=5, y=8, width 149.
        Dim capH As Integer = If(_trackEnd IsNot Nothing, _trackEnd.Height, 7)
        Dim thumbSize As Size = GetThumbSize()
        Dim x As Integer = thumbSize.Width \ 2
        Dim y As Integer = (ClientSize.Height - capH) \ 2
        Dim w As Integer = Math.Max(1, ClientSize.Width - thumbSize.Width)
        Return New Rectangle(x, y, w, capH)
    End Function

    Private Function GetVerticalTrackRect() As Rectangle
        Dim capH As Integer = If(_trackEnd IsNot Nothing, _trackEnd.Height, 7)
        Dim thumbSize As Size = GetThumbSize()
        Dim x As Integer = (ClientSize.Width - capH) \ 2
        Dim y As Integer = thumbSize.Height \ 2
        Dim h As Integer = Math.Max(1, ClientSize.Height - thumbSize.Height)
        Return New Rectangle(x, y, capH, h)
    End Function

    Private Function GetThumbRect() As Rectangle
        Dim thumbSize As Size = GetThumbSize()

        If _orientation = FrontierBobScrollbarOrientation.Horizontal Then
            Dim trackRect As Rectangle = GetHorizontalTrackRect()
            Dim travel As Integer = Math.Max(1, trackRect.Width)
            Dim ratio As Double = GetValueRatio()
            ' The thumb centre sits at ratio times travel past the track start. Value 50 of 0..100
            ' gives CInt(0.5*149), which is 74 because CInt rounds halves to even, so centreX is
            ' 79, x is 74 and y is (24-19)\2 = 2.
            Dim centerX As Integer = trackRect.Left + CInt(ratio * travel)
            Dim x As Integer = centerX - (thumbSize.Width \ 2)
            Dim y As Integer = (ClientSize.Height - thumbSize.Height) \ 2
            Return New Rectangle(x, y, thumbSize.Width, thumbSize.Height)
        Else
            Dim trackRect As Rectangle = GetVerticalTrackRect()
            Dim travel As Integer = Math.Max(1, trackRect.Height)
            Dim ratio As Double = GetValueRatio()
            Dim centerY As Integer = trackRect.Top + CInt(ratio * travel)
            Dim x As Integer = (ClientSize.Width - thumbSize.Width) \ 2
            Dim y As Integer = centerY - (thumbSize.Height \ 2)
            Return New Rectangle(x, y, thumbSize.Width, thumbSize.Height)
        End If
    End Function

    Private Function GetValueRatio() As Double
        ' An empty range puts the thumb at the start of the track and avoids dividing by zero; the
        ' clamps below keep the result between 0 and 1.
        If _maximum <= _minimum Then
            Return 0.0
        End If

        Dim span As Double = CDbl(_maximum - _minimum)
        Dim posValue As Double = CDbl(_value - _minimum)

        If posValue < 0 Then
            posValue = 0
        End If

        If posValue > span Then
            posValue = span
        End If

        Return posValue / span
    End Function

    ''' <summary>
    ''' Inverts GetThumbRect for a drag by rebuilding the thumb centre from the pointer, the grab
    ''' offset and half the thumb. A thumb at x=74 grabbed at 77 gives an offset of 3; moving the
    ''' pointer to 100 gives a centre of 102, so (102-5)/149 ≈ 0.651, which becomes value 65.
    ''' </summary>
    Private Function ValueFromMouseLocation(pt As Point) As Integer
        If _maximum <= _minimum Then
            Return _minimum
        End If

        If _orientation = FrontierBobScrollbarOrientation.Horizontal Then
            Dim trackRect As Rectangle = GetHorizontalTrackRect()
            Dim thumbLeft As Integer = pt.X - _dragOffset
            Dim centerX As Integer = thumbLeft + (GetThumbSize().Width \ 2)
            Dim ratio As Double = (CDbl(centerX - trackRect.Left) / CDbl(Math.Max(1, trackRect.Width)))
            Return ValueFromRatio(ratio)
        Else
            Dim trackRect As Rectangle = GetVerticalTrackRect()
            Dim thumbTop As Integer = pt.Y - _dragOffset
            Dim centerY As Integer = thumbTop + (GetThumbSize().Height \ 2)
            Dim ratio As Double = (CDbl(centerY - trackRect.Top) / CDbl(Math.Max(1, trackRect.Height)))
            Return ValueFromRatio(ratio)
        End If
    End Function

    ''' <summary>
    ''' On a track press the pointer itself is taken as the new thumb centre, for example x=42 gives
    ''' (42-5)/149 ≈ 0.248, which becomes value 25.
    ''' </summary>
    Private Function ValueFromTrackClick(pt As Point) As Integer
        If _maximum <= _minimum Then
            Return _minimum
        End If

        If _orientation = FrontierBobScrollbarOrientation.Horizontal Then
            Dim trackRect As Rectangle = GetHorizontalTrackRect()
            Dim ratio As Double = (CDbl(pt.X - trackRect.Left) / CDbl(Math.Max(1, trackRect.Width)))
            Return ValueFromRatio(ratio)
        Else
            Dim trackRect As Rectangle = GetVerticalTrackRect()
            Dim ratio As Double = (CDbl(pt.Y - trackRect.Top) / CDbl(Math.Max(1, trackRect.Height)))
            Return ValueFromRatio(ratio)
        End If
    End Function

    ''' <summary>
    ''' Pointer positions beyond either end clamp to ratios 0 or 1 and so give Minimum or Maximum;
    ''' CInt rounds the scaled span to the nearest integer, with halves going to even.
    ''' </summary>
    Private Function ValueFromRatio(ratio As Double) As Integer
        If ratio < 0 Then
            ratio = 0
        End If

        If ratio > 1 Then
            ratio = 1
        End If

        Dim span As Integer = _maximum - _minimum
        Return _minimum + CInt(span * ratio)
    End Function
#End Region

#Region "Mouse / Keyboard"
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        If Not Enabled Then
            Return
        End If

        If e.Button <> MouseButtons.Left Then
            Return
        End If

        ' Focus is taken so the arrow, page, Home and End keys reach OnKeyDown afterwards.
        Focus()

        Dim thumbRect As Rectangle = GetThumbRect()

        ' Grabbing the thumb keeps the pointer's offset within it. Pressing the track jumps the
        ' thumb centre to the pointer and sets the offset to half the thumb, so the drag that
        ' follows keeps the pointer at the thumb centre.
        If thumbRect.Contains(e.Location) Then
            _dragging = True

            If _orientation = FrontierBobScrollbarOrientation.Horizontal Then
                _dragOffset = e.X - thumbRect.X
            Else
                _dragOffset = e.Y - thumbRect.Y
            End If
        Else
            _dragging = True

            Dim thumbSize As Size = GetThumbSize()

            If _orientation = FrontierBobScrollbarOrientation.Horizontal Then
                _dragOffset = thumbSize.Width \ 2
            Else
                _dragOffset = thumbSize.Height \ 2
            End If

            SetValue(ValueFromTrackClick(e.Location), True)
        End If

        ' Capturing the mouse keeps move and up events arriving while the pointer is outside the
        ' control, so a drag past either end pins the value at Minimum or Maximum.
        Capture = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        If Not Enabled Then
            Return
        End If

        If _dragging Then
            ' SetValue drops moves that land on the current value, so ValueChanged fires only when
            ' the dragged value changes.
            SetValue(ValueFromMouseLocation(e.Location), True)
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)

        If e.Button <> MouseButtons.Left Then
            Return
        End If

        ' Only the left button ends the drag, matching OnMouseDown, which starts one only for that
        ' button.
        _dragging = False
        Capture = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)

        If Not _dragging Then
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)

        If Not Enabled Then
            Return
        End If

        ' The vertical geometry puts the minimum at the top, so there Up and Down, and PageUp and
        ' PageDown, trade places to move the thumb the way the key points.
        Dim keyCode As Keys = e.KeyCode
        If _orientation = FrontierBobScrollbarOrientation.Vertical Then
            Select Case keyCode
                Case Keys.Up : keyCode = Keys.Down
                Case Keys.Down : keyCode = Keys.Up
                Case Keys.PageUp : keyCode = Keys.PageDown
                Case Keys.PageDown : keyCode = Keys.PageUp
            End Select
        End If

        Select Case keyCode
            ' Down and Left both decrease the value, so the thumb moves left, or up once the swap
            ' above has turned the Up key into Down.
            Case Keys.Left, Keys.Down
                ' SetValue clamps, so Left at Minimum changes nothing and raises nothing. Handled
                ' and SuppressKeyPress keep the key from going on to other handling and to
                ' KeyPress.
                SetValue(_value - _smallChange, True)
                e.Handled = True
                e.SuppressKeyPress = True

            Case Keys.Up, Keys.Right
                SetValue(_value + _smallChange, True)
                e.Handled = True
                e.SuppressKeyPress = True

            Case Keys.PageDown
                SetValue(_value - _largeChange, True)
                e.Handled = True
                e.SuppressKeyPress = True

            Case Keys.PageUp
                SetValue(_value + _largeChange, True)
                e.Handled = True
                e.SuppressKeyPress = True

            Case Keys.Home
                SetValue(_minimum, True)
                e.Handled = True
                e.SuppressKeyPress = True

            Case Keys.End
                SetValue(_maximum, True)
                e.Handled = True
                e.SuppressKeyPress = True
        End Select
    End Sub
#End Region

#Region "Value Changing"
    Private Sub SetValue(newValue As Integer, shouldRaiseEvent As Boolean)
        ' Out-of-range input is clamped to the nearest end first. An unchanged result returns
        ' without repainting or raising; every caller here passes True.
        Dim clamped As Integer = Math.Max(_minimum, Math.Min(_maximum, newValue))

        If _value = clamped Then
            Return
        End If

        _value = clamped
        Invalidate()

        If shouldRaiseEvent Then
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End If
    End Sub
#End Region

#Region "Color Handling"
    Protected Overrides Sub OnBackColorChanged(e As EventArgs)
        MyBase.OnBackColorChanged(e)

        ' Any change made outside the _internalBackColorChange brackets counts as set from outside
        ' and permanently stops parent snapping.
        If Not _internalBackColorChange Then
            _userBackColorSet = True
        End If

        Invalidate()
    End Sub

    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)
        ' The handler is moved to the new parent before its colour is copied, so later parent
        ' colour changes are followed as well.
        AddRemoveParentHandlers()
        ApplyParentBackColorIfApplicable()
    End Sub

    Private Sub AddRemoveParentHandlers()
        Try
            If _hookedParent IsNot Nothing Then
                ' Removing from the parent it was added to before adding leaves at most one
                ' subscription, on the current parent, even when this runs more than once for it.
                RemoveHandler _hookedParent.BackColorChanged, AddressOf Parent_BackColorChanged
            End If
        Catch
        End Try

        Try
            If Parent IsNot Nothing Then
                AddHandler Parent.BackColorChanged, AddressOf Parent_BackColorChanged
            End If
            ' Recorded even when Parent is Nothing, so after removal from a parent nothing is left
            ' to unhook; exceptions in either step are swallowed.
            _hookedParent = Parent
        Catch
        End Try
    End Sub

    Private Sub Parent_BackColorChanged(sender As Object, e As EventArgs)
        ApplyParentBackColorIfApplicable()
    End Sub

    Private Sub ApplyParentBackColorIfApplicable()
        ' Copies the parent's colour only while snapping is on, a parent exists and BackColor has
        ' not been set from outside; the flag brackets the write so it is not counted as a colour
        ' set from outside.
        If Not _snapBackColorToParent Then
            Return
        End If

        If Parent Is Nothing Then
            Return
        End If

        If _userBackColorSet Then
            Return
        End If

        _internalBackColorChange = True
        BackColor = Parent.BackColor
        _internalBackColorChange = False
        _userBackColorSet = False
    End Sub
#End Region

#Region "Layout Helpers"
    Private Sub ApplyRecommendedSize()
        ' Cleared first, so the old orientation's minimum does not clamp the new size.
        MinimumSize = Size.Empty
        ' Only sizes outside the range for the orientation are reset. Horizontal keeps widths of
        ' 80 or more and heights from 20 to 32, otherwise using 160 and 24; vertical applies the
        ' same rules with width and height swapped.
        If _orientation = FrontierBobScrollbarOrientation.Horizontal Then
            If Width < 80 Then
                Width = 160
            End If

            If Height > 32 OrElse Height < 20 Then
                Height = 24
            End If

            MinimumSize = New Size(40, 20)
        Else
            If Height < 80 Then
                Height = 160
            End If

            If Width > 32 OrElse Width < 20 Then
                Width = 24
            End If

            MinimumSize = New Size(20, 40)
        End If
    End Sub
#End Region

#Region "Image Helpers"
    Private Function CloneImage(img As Image) As Image
        If img Is Nothing Then
            Return Nothing
        End If

        Try
            ' Any failure while cloning yields Nothing, which the painting code treats as a
            ' missing image.
            Return DirectCast(img.Clone(), Image)
        Catch
            Return Nothing
        End Try
    End Function

    Private Function MirrorImage(img As Image) As Image
        If img Is Nothing Then
            Return Nothing
        End If

        ' Flips the clone left to right; the caller owns the returned image and disposes it.
        Dim mirrored As Image = DirectCast(img.Clone(), Image)
        mirrored.RotateFlip(RotateFlipType.RotateNoneFlipX)
        Return mirrored
    End Function

    Private Function RotateImage(img As Image, rotateFlip As RotateFlipType) As Image
        If img Is Nothing Then
            Return Nothing
        End If

        ' The clone is turned in place and handed to the caller, who disposes it.
        Dim rotated As Image = DirectCast(img.Clone(), Image)
        rotated.RotateFlip(rotateFlip)
        Return rotated
    End Function
#End Region

#Region "Safe Dispose"
    ''' <summary>
    ''' ByRef lets this null the caller's own field. The Finally nulls it even when Dispose throws,
    ''' so later painting takes the fallback path and a second call does nothing.
    ''' </summary>
    Private Sub SafeDispose(Of T As Class)(ByRef obj As T)
        Try
            Dim d As IDisposable = TryCast(obj, IDisposable)

            If d IsNot Nothing Then
                d.Dispose()
            End If
        Catch
        Finally
            obj = Nothing
        End Try
    End Sub
#End Region

End Class
