''' <summary>
''' The word balloon FrontierActorControl speaks through: a borderless top-most form that takes no
''' focus, holding a FrontierRgnwndControl whose label shows the words one at a time.
''' </summary>
Friend NotInheritable Class Balloon
    Inherits Form

    Private Const BalloonWidth As Integer = 200

    Private ReadOnly _frame As New FrontierRgnwndControl()
    Private ReadOnly _label As New FrontierLabelControl()
    Private ReadOnly _scrollTimer As New Timer()
    Private _words As String() = New String() {}
    Private _shownWords As Integer = 0

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        ' Outside the balloon's region the form shows its own colour, which the key makes clear.
        BackColor = Color.Magenta
        TransparencyKey = Color.Magenta
        Size = New Size(BalloonWidth, 60)

        _frame.Dock = DockStyle.Fill
        _label.UseAliasedText = False
        _label.WordWrap = True
        _label.AutoSizeHeightToText = True
        _label.Dock = DockStyle.Top
        _frame.ContentPanel.Controls.Add(_label)
        Controls.Add(_frame)

        AddHandler _scrollTimer.Tick, AddressOf ScrollTimer_Tick
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Sizes the balloon to the whole text, then shows it a word at a time so that all of it stands
    ''' by half of durationMs.
    ''' </summary>
    Public Sub SetScrollingText(text As String, durationMs As Integer)
        StopScrolling()
        _words = If(text, "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

        ' The label grows to fit the text at its width.
        _label.Text = ""
        _label.Height = 1
        _label.Text = String.Join(" ", _words)
        Height = _label.Height + _frame.Padding.Vertical

        _shownWords = Math.Min(1, _words.Length)
        _label.Text = String.Join(" ", _words, 0, _shownWords)
        If _words.Length > 1 Then
            _scrollTimer.Interval = Math.Max(1, durationMs \ 2 \ _words.Length)
            _scrollTimer.Start()
        End If
    End Sub

    Public Sub StopScrolling()
        _scrollTimer.Stop()
    End Sub

    Public Sub SignalHidden()
        StopScrolling()
        _label.Text = ""
    End Sub

    Private Sub ScrollTimer_Tick(sender As Object, e As EventArgs)
        _shownWords += 1
        _label.Text = String.Join(" ", _words, 0, _shownWords)
        If _shownWords >= _words.Length Then StopScrolling()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _scrollTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
