' Draws a notebook-style panel: a page filled with FillColor over an offset white shadow page,
' both edged in grey, with a row of shingle images tiled across the top. The constructor turns on
' owner-drawn, double-buffered painting and loads the default shingle texture. OnPaintBackground
' fills with the parent's color, then OnPaint lays out the page from PageTop, PageOffset and the
' fixed top inset, calls DrawUtopiaPage twice and DrawShingles once. Each property setter stores
' its value and invalidates, and the setters that move the page also recompute Padding so child
' controls laid out by Padding stay inside the page.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

<ToolboxItem(True)> _
<ToolboxBitmap(GetType(FrontierNotebookPanelControl), "FrontierNotepadPanelControlIcon.bmp")> _
Partial Public Class FrontierNotebookPanelControl
    Inherits UserControl

    Private _fillColor As Color = Color.White

    ''' <summary>
    ''' Fixed gap in pixels added above the page and used as the base row for the shingles; no
    ''' property exposes it.
    ''' </summary>
    Private _topInset As Integer = 2

    Private _pageTop As Integer = 4
    Private _pageOffset As Integer = 2

    Private _shingleImage As Image = Nothing
    Private _shingleLeftMargin As Integer = 0
    Private _shingleRightMargin As Integer = 0
    Private _shingleSpacing As Integer = 2
    ''' <summary>
    ''' Negative by default so the shingles start at y = 0 (2 + -2).
    ''' </summary>
    Private _shingleTop As Integer = -2

    Public Sub New()
        InitializeComponent()

        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        ' Must be set before BackColor becomes Transparent, because WinForms rejects a transparent
        ' BackColor without this style.
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        Me.BackColor = Color.Transparent
        Me.MinimumSize = New Size(24, 24)

        ' A missing or unreadable resource leaves no shingle image, and DrawShingles then draws
        ' nothing.
        Try
            _shingleImage = My.Resources.shingletexture
        Catch
            _shingleImage = Nothing
        End Try

        UpdateInteriorPadding()
    End Sub

    <Category("Frontier Notebook")> _
    Public Property FillColor() As Color
        Get
            Return _fillColor
        End Get
        Set(ByVal value As Color)
            _fillColor = value
            Me.Invalidate()
        End Set
    End Property

    <Category("Frontier Notebook"), DefaultValue(4)> _
    Public Property PageTop() As Integer
        Get
            Return _pageTop
        End Get
        Set(ByVal value As Integer)
            ' Negative values are clamped to zero, as in every integer setter except ShingleTop.
            _pageTop = Math.Max(0, value)
            UpdateInteriorPadding()
            Me.Invalidate()
        End Set
    End Property

    <Category("Frontier Notebook"), DefaultValue(2)> _
    Public Property PageOffset() As Integer
        Get
            Return _pageOffset
        End Get
        Set(ByVal value As Integer)
            _pageOffset = Math.Max(0, value)
            UpdateInteriorPadding()
            Me.Invalidate()
        End Set
    End Property

    <Category("Frontier Notebook")> _
    Public Property ShingleImage() As Image
        Get
            Return _shingleImage
        End Get
        Set(ByVal value As Image)
            _shingleImage = value
            Me.Invalidate()
        End Set
    End Property

    <Category("Frontier Notebook"), DefaultValue(0)> _
    Public Property ShingleLeftMargin() As Integer
        Get
            Return _shingleLeftMargin
        End Get
        Set(ByVal value As Integer)
            _shingleLeftMargin = Math.Max(0, value)
            Me.Invalidate()
        End Set
    End Property

    <Category("Frontier Notebook"), DefaultValue(0)> _
    Public Property ShingleRightMargin() As Integer
        Get
            Return _shingleRightMargin
        End Get
        Set(ByVal value As Integer)
            _shingleRightMargin = Math.Max(0, value)
            Me.Invalidate()
        End Set
    End Property

    <Category("Frontier Notebook"), DefaultValue(2)> _
    Public Property ShingleSpacing() As Integer
        Get
            Return _shingleSpacing
        End Get
        Set(ByVal value As Integer)
            _shingleSpacing = Math.Max(0, value)
            Me.Invalidate()
        End Set
    End Property

    <Category("Frontier Notebook"), DefaultValue(-2)> _
    Public Property ShingleTop() As Integer
        Get
            Return _shingleTop
        End Get
        Set(ByVal value As Integer)
            ' Not clamped, so a negative value lifts the shingles above the top inset, even past
            ' the control's top edge.
            _shingleTop = value
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        UpdateInteriorPadding()
    End Sub

    Private Sub UpdateInteriorPadding()
        ' Keeps the layout area inside the drawn page: with PageTop 4 and PageOffset 2 this gives
        ' Padding left 4, top 10, right 6, bottom 6, where the extra right and bottom space covers
        ' the shadow strip.
        Me.Padding = New Padding(4, _pageTop + 6, 4 + _pageOffset, 4 + _pageOffset)
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        ' Replaces the default background painting, which is not called, with a solid fill in the
        ' parent's color.
        PaintParentBackground(e.Graphics)
    End Sub

    Private Sub PaintParentBackground(ByVal g As Graphics)
        ' Used when the control has no parent yet, such as before it is added to a form.
        Dim bg As Color = SystemColors.Control

        If Me.Parent IsNot Nothing Then
            bg = Me.Parent.BackColor
        End If

        Using brush As New SolidBrush(bg)
            g.FillRectangle(brush, Me.ClientRectangle)
        End Using
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim g As Graphics = e.Graphics
        ' Antialiasing and blending are off so one-pixel edges and the shingle texture stay crisp.
        g.SmoothingMode = SmoothingMode.None
        g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
        g.PixelOffsetMode = PixelOffsetMode.Default
        g.CompositingMode = CompositingMode.SourceOver

        If Me.ClientSize.Width < 8 OrElse Me.ClientSize.Height < 8 Then
            Return
        End If

        ' With a 200 x 100 client and the default settings this is (1, 6, 196, 91). The shadow
        ' then lands at (3, 8, 196, 91), whose right and bottom edges fall on the last pixel
        ' column and row, 199 and 99.
        Dim pageRect As New Rectangle(1, _pageTop + _topInset, Me.ClientSize.Width - _pageOffset - 2, Me.ClientSize.Height - _pageTop - _pageOffset - _topInset - 1)

        If pageRect.Width < 8 OrElse pageRect.Height < 8 Then
            Return
        End If

        Dim shadowRect As New Rectangle(pageRect.X + _pageOffset, pageRect.Y + _pageOffset, pageRect.Width, pageRect.Height)

        ' The white shadow is drawn first so the page covers all of it except the PageOffset strip
        ' on the right and bottom.
        DrawUtopiaPage(g, shadowRect, Color.White)
        DrawUtopiaPage(g, pageRect, _fillColor)
        DrawShingles(g)
    End Sub

    ''' <summary>
    ''' Paints one page: a solid fill, then a dark grey outline whose right and bottom lines sit on
    ''' r.Right and r.Bottom. Next comes a light grey bevel one pixel inside the bottom and right
    ''' edges, and finally the dark right and bottom edges again on top of it.
    ''' </summary>
    Private Sub DrawUtopiaPage(ByVal g As Graphics, ByVal r As Rectangle, ByVal pageColor As Color)
        If r.Width < 4 OrElse r.Height < 4 Then
            Return
        End If

        Dim bottomRightEdge As Color = Color.FromArgb(&H80, &H80, &H80)
        Dim greyBottomInterior As Color = Color.FromArgb(&HC0, &HC0, &HC0)

        Using brush As New SolidBrush(pageColor)
            g.FillRectangle(brush, r)
        End Using

        Using pen As New Pen(bottomRightEdge)
            g.DrawRectangle(pen, r)
        End Using

        Using pen As New Pen(greyBottomInterior)
            g.DrawLine(pen, r.Left + 1, r.Bottom - 1, r.Right - 1, r.Bottom - 1)
            g.DrawLine(pen, r.Right - 1, r.Top + 1, r.Right - 1, r.Bottom - 1)
        End Using

        Using pen As New Pen(bottomRightEdge)
            g.DrawLine(pen, r.Right, r.Top, r.Right, r.Bottom)
            g.DrawLine(pen, r.Left, r.Bottom, r.Right, r.Bottom)
        End Using
    End Sub

    Private Sub DrawShingles(ByVal g As Graphics)
        If _shingleImage Is Nothing Then
            Return
        End If

        If _shingleImage.Width <= 0 OrElse _shingleImage.Height <= 0 Then
            Return
        End If

        ' The step is the image width plus the gap. The first shingle starts one full step in from
        ' the left margin, and the right limit also keeps one step clear.
        Dim spacing As Integer = _shingleImage.Width + _shingleSpacing
        Dim x As Integer = _shingleLeftMargin + spacing
        Dim y As Integer = _topInset + _shingleTop
        Dim rightLimit As Integer = Me.ClientSize.Width - _shingleRightMargin - spacing

        ' Example: client width 200, a 10-pixel image, gap 2 and no margins give a step of 12 and
        ' a limit of 188. x runs 12, 24, up to 168, and 180 stops because 190 exceeds 188, so 14
        ' shingles are drawn.
        Do While x + _shingleImage.Width <= rightLimit
            ' Drawn at the image's own pixel size, with no scaling to fit the row.
            g.DrawImageUnscaled(_shingleImage, x, y)
            x += spacing
        Loop
    End Sub
End Class
