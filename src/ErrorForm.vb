''' <summary>
''' Shows a short-lived error window that uses magenta as its transparent colour, plays an embedded
''' WAV when it loads, and closes when CloseTimer ticks, clearing the shared ShownBlockedActWarning
''' flag; StartTimer reveals PictureBox1 once.
''' </summary>
Public Class ErrorForm
    Private Sub ErrorForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.TransparencyKey = Color.Magenta
        PlayEmbeddedErrorWav()
        CloseTimer.Start()
    End Sub
    Private Sub PlayEmbeddedErrorWav()
        Try
            Dim ums As System.IO.UnmanagedMemoryStream = My.Resources.Error1
            ' Rewinds so SoundPlayer reads the WAV from its header.
            If ums.CanSeek Then ums.Position = 0
            Dim player As New System.Media.SoundPlayer(ums)
            ' Play is asynchronous, and any failure is swallowed, so loading continues.
            player.Play()
        Catch
        End Try
    End Sub
    Private Sub CloseTimer_Tick(sender As Object, e As EventArgs) Handles CloseTimer.Tick
        Me.Close()
        ShownBlockedActWarning = False
    End Sub
    Private Sub StartTimer_Tick(sender As Object, e As EventArgs) Handles StartTimer.Tick
        'Hack to stop doubleblint
        PictureBox1.Visible = True
        ' Disposing the timer stops further ticks, so this runs only once.
        StartTimer.Dispose()
    End Sub
End Class
