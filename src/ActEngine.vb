Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Loads a .ACT character, plays its actions on the UI thread with a WinForms Timer and draws its
''' poses. After the known header the file uses this engine's own layout (see the README).
''' </summary>
Public Class ActEngine
    Implements IDisposable

    ''' <summary>
    ''' Raised by ShowPose each time a pose is set, which includes the rest pose from
    ''' StartAutoPlayback and RestPose as well as poses inside actions.
    ''' </summary>
    Public Event PoseChanged(poseId As Integer)
    ''' <summary>
    ''' Raised from PlayAction after the previous action is stopped and the new one installed, but
    ''' before its first event runs.
    ''' </summary>
    Public Event ActionStarted(actionId As Integer)
    ''' <summary>
    ''' Raised only when an action runs off its last event or reaches an end event; StopAction and
    ''' an interrupting PlayAction never raise it.
    ''' </summary>
    Public Event ActionFinished(actionId As Integer)

    ''' <summary>
    ''' The action auto-idle plays; a character without action 1 never idles.
    ''' </summary>
    Private Const IdleActionId As Integer = 1
    ''' <summary>
    ''' Bytes before the name: magic and fields up to the 32-bit size at offset 14, so a name of
    ''' length n ends at 18 + n.
    ''' </summary>
    Private Const HeaderSize As Integer = 18
    ''' <summary>Show actions make the character visible; FrontierActorControl reads these too.</summary>
    Friend Shared ReadOnly ShowActionIds As New HashSet(Of Integer)({2, 32})
    ''' <summary>Hide actions leave the character hidden when they finish.</summary>
    Friend Shared ReadOnly HideActionIds As New HashSet(Of Integer)({3, 31})

    ''' <summary>
    ''' Raw image bytes indexed by pose id, decoded only in RenderPose.
    ''' </summary>
    Private ReadOnly _poses As New List(Of Byte())()
    Private ReadOnly _sounds As New List(Of Byte())()
    ''' <summary>
    ''' Action ids in file order, as GetActions returns them; a repeated id appears twice here while
    ''' _actions keeps its last event list.
    ''' </summary>
    Private ReadOnly _actionIds As New List(Of Integer)()
    Private ReadOnly _actions As New Dictionary(Of Integer, List(Of ActEvent))()
    ''' <summary>
    ''' Scaled, colour-keyed bitmaps owned by the engine, disposed through InvalidateRenderCache.
    ''' </summary>
    Private ReadOnly _renderCache As New Dictionary(Of String, Bitmap)()
    ''' <summary>
    ''' One-shot timer for both pose delays and the deferred idle restart; Timer_Tick stops it on
    ''' every tick.
    ''' </summary>
    Private ReadOnly _timer As New Timer()

    ''' <summary>
    ''' Handed with each sound to FrontierSoundHub.TryPlay; zero until SetSoundOwnerHwnd is called.
    ''' </summary>
    Private _soundOwner As IntPtr = IntPtr.Zero
    Private _playbackRunning As Boolean = False
    ''' <summary>
    ''' True from FinishAction scheduling idle until the next tick; StopAction clears it, so a newly
    ''' started action cancels a pending idle.
    ''' </summary>
    Private _idlePending As Boolean = False
    ''' <summary>Nothing while no action plays.</summary>
    Private _events As List(Of ActEvent) = Nothing
    ''' <summary>
    ''' Index of the next event; a delayed pose leaves it past that pose so the tick resumes after
    ''' it.
    ''' </summary>
    Private _eventIndex As Integer = 0
    Private _currentActionId As Integer = 0
    ''' <summary>Bumped whenever an action starts or stops, so a handler that does either ends the old run.</summary>
    Private _generation As Integer = 0

    Public Property AutoIdleEnabled As Boolean = True
    Public Property TransparencyColor As Color = Color.Empty
    Public Property TransparencyTolerance As Byte = 0

    ''' <summary>
    ''' -1 until the first ShowPose; it may name a pose outside the loaded ones, which DrawPoseInto
    ''' then skips.
    ''' </summary>
    Public ReadOnly Property CurrentPoseId As Integer = -1
    Public ReadOnly Property ImageShow As Integer = 0
    ''' <summary>
    ''' Set when a hide action finishes and cleared when a show action starts; while set,
    ''' FinishAction schedules no idle.
    ''' </summary>
    Public ReadOnly Property IsHidden As Boolean = False
    Public ReadOnly Property CharacterName As String = ""
    Public ReadOnly Property CharacterDescription As String = ""
    Public ReadOnly Property CharacterVersion As String = ""
    Public ReadOnly Property PixelWidth As Integer = 0
    Public ReadOnly Property PixelHeight As Integer = 0
    Public ReadOnly Property PickMePhraseId As Integer = -1
    Public ReadOnly Property PickMePhrases As String() = New String() {}

    Public ReadOnly Property CharacterAnimationCount As Integer
        Get
            Return _actionIds.Count
        End Get
    End Property

    Public Sub New()
        AddHandler _timer.Tick, AddressOf Timer_Tick
    End Sub

#Region "Load"

    ''' <summary>
    ''' Wrong magic or format version, a short file, or a size field that is not the file's length
    ''' throws InvalidDataException.
    ''' </summary>
    Public Sub Load(path As String)
        ' The whole file is read first so the size field can be compared with the real length.
        Dim data As Byte() = File.ReadAllBytes(path)
        ' Bytes 0 to 3 must match exactly, and the 16-bit format version at offset 6 must be 1;
        ' files of 4 to 7 bytes pass this and fail at the first read past their end.
        If data.Length < 4 OrElse data(0) <> AscW("L"c) OrElse data(1) <> AscW("P"c) OrElse data(2) <> 1 OrElse data(3) <> 0 OrElse
           (data.Length >= 8 AndAlso BitConverter.ToUInt16(data, 6) <> 1) Then
            ' The first rejected file outside design time sets ShownBlockedActWarning and shows an
            ' ErrorForm; later ones, and any in the designer, only throw.
            If Not ShownBlockedActWarning AndAlso LicenseManager.UsageMode <> LicenseUsageMode.Designtime Then
                ShownBlockedActWarning = True
                Dim popup As New ErrorForm()
                popup.Show()
            End If
            Throw New InvalidDataException("Unsupported actor file: " & path)
        End If

        Try
            Using r As New BinaryReader(New MemoryStream(data))
                ' From offset 8: name length, end-of-header offset and file size; bytes 4 and 5
                ' are not read.
                r.BaseStream.Position = 8
                Dim nameLength As Integer = r.ReadUInt16()
                Dim endOfHeader As Long = r.ReadUInt32()
                ' A trimmed or padded copy fails here: trimming 3 bytes from a file whose size
                ' field says N leaves N - 3 bytes, which no longer matches.
                If r.ReadUInt32() <> data.Length Then Throw New InvalidDataException("The size field does not match the file's length: " & path)
                _CharacterName = Latin1.GetString(r.ReadBytes(nameLength))
                ' ReadBytes returns fewer bytes at the end of data instead of throwing, so a cut
                ' name leaves the position under 18 + nameLength, e.g. under 24 for Tester, and
                ' the catch reports it as ending early.
                If r.BaseStream.Position < HeaderSize + nameLength Then Throw New EndOfStreamException()
                ' The body starts at the stored end-of-header offset, so any bytes between the
                ' name and that offset are skipped.
                r.BaseStream.Position = endOfHeader

                _CharacterDescription = ReadStr(r)
                _CharacterVersion = ReadStr(r)
                _PixelWidth = r.ReadUInt16()
                _PixelHeight = r.ReadUInt16()
                _ImageShow = r.ReadInt16()
                _PickMePhraseId = r.ReadInt16()

                ' A count of 0 gives an empty array, since the upper bound becomes -1.
                Dim phrases(r.ReadUInt16() - 1) As String
                For i As Integer = 0 To phrases.Length - 1
                    phrases(i) = ReadStr(r)
                Next
                _PickMePhrases = phrases

                ' Poses and sounds share one layout: a 16-bit count, then per entry a 32-bit
                ' length and that many bytes.
                ReadBlobs(r, _poses)
                ReadBlobs(r, _sounds)

                ' Each action is a signed 16-bit id and a 16-bit event count; each event is a kind
                ' byte, a signed 16-bit target and a 16-bit delay in ms, which sound and end
                ' events read but drop.
                Dim actionCount As Integer = r.ReadUInt16()
                For a As Integer = 1 To actionCount
                    Dim id As Integer = r.ReadInt16()
                    Dim events As New List(Of ActEvent)()
                    Dim eventCount As Integer = r.ReadUInt16()
                    For e As Integer = 1 To eventCount
                        Dim kind As Byte = r.ReadByte()
                        Dim target As Integer = r.ReadInt16()
                        Dim delay As Integer = r.ReadUInt16()
                        Select Case kind
                            Case 0 : events.Add(ActEvent.Pose(target, delay))
                            Case 1 : events.Add(ActEvent.Sound(target))
                            Case 2 : events.Add(ActEvent.EndOfAnim())
                            ' This InvalidDataException passes straight out; the catch below only
                            ' rewraps EndOfStreamException.
                            Case Else : Throw New InvalidDataException("Unknown event kind " & kind & " in action " & id & ".")
                        End Select
                    Next
                    _actionIds.Add(id)
                    _actions(id) = events
                Next
            End Using
        Catch ex As EndOfStreamException
            Throw New InvalidDataException("The file ends early: " & path, ex)
        End Try
    End Sub

    Private Shared ReadOnly Property Latin1 As Text.Encoding
        Get
            Return Text.Encoding.GetEncoding(28591)
        End Get
    End Property

    ''' <summary>
    ''' A 16-bit byte count, then that many bytes; a count running past the data throws
    ''' EndOfStreamException for Load to rewrap.
    ''' </summary>
    Private Shared Function ReadStr(r As BinaryReader) As String
        Dim count As Integer = r.ReadUInt16()
        Dim bytes As Byte() = r.ReadBytes(count)
        If bytes.Length < count Then Throw New EndOfStreamException()
        Return Latin1.GetString(bytes)
    End Function

    Private Shared Sub ReadBlobs(r As BinaryReader, into As List(Of Byte()))
        Dim count As Integer = r.ReadUInt16()
        For i As Integer = 1 To count
            Dim length As Integer = CInt(r.ReadUInt32())
            Dim bytes As Byte() = r.ReadBytes(length)
            If bytes.Length < length Then Throw New EndOfStreamException()
            into.Add(bytes)
        Next
    End Sub

#End Region

#Region "Playback"

    Public Sub SetSoundOwnerHwnd(hwnd As IntPtr)
        _soundOwner = hwnd
    End Sub

    Public Function GetActions() As Integer()
        Return _actionIds.ToArray()
    End Function

    ''' <summary>
    ''' The rest pose is shown first so the character has a pose even with autoIdle off; the
    ''' AutoIdleEnabled set here also decides whether FinishAction restarts idle later.
    ''' </summary>
    Public Sub StartAutoPlayback(autoIdle As Boolean)
        AutoIdleEnabled = autoIdle
        _playbackRunning = True
        ShowPose(_ImageShow)
        If autoIdle Then PlayIdle()
    End Sub

    ''' <summary>Stops the timer and any action; the pose stays.</summary>
    Public Sub StopAutoPlayback()
        _playbackRunning = False
        StopAction()
    End Sub

    Public Sub PlayIdle()
        PlayAction(IdleActionId, True)
    End Sub

    ''' <summary>
    ''' Without stopPlayback a running action keeps going and its next pose replaces the rest pose.
    ''' </summary>
    Public Sub RestPose(stopPlayback As Boolean)
        If stopPlayback Then StopAutoPlayback()
        ShowPose(_ImageShow)
    End Sub

    ''' <summary>
    ''' An id the character lacks does nothing. Without interrupt nothing happens while another
    ''' action plays; with it, that action is dropped without ActionFinished.
    ''' </summary>
    Public Sub PlayAction(actionId As Integer, interrupt As Boolean)
        Dim events As List(Of ActEvent) = Nothing
        ' This check comes before StopAction, so asking for a missing id leaves the current action
        ' playing.
        If Not _actions.TryGetValue(actionId, events) Then Return
        If _events IsNot Nothing AndAlso Not interrupt Then Return

        ' Bumps _generation, stops the timer and clears a pending idle before the new action is
        ' installed.
        StopAction()
        _events = events
        _eventIndex = 0
        _currentActionId = actionId
        ' Captured after the bump: if an ActionStarted handler starts or stops an action,
        ' _generation moves on and this action's events are not run here.
        Dim generation As Integer = _generation

        ' Unhiding happens as the show action starts, not when it ends.
        If ShowActionIds.Contains(actionId) Then _IsHidden = False
        RaiseEvent ActionStarted(actionId)
        If generation = _generation Then RunEvents()
    End Sub

    ''' <summary>
    ''' Raises nothing; the bump lets any RunEvents or FinishAction still on the stack notice that
    ''' its run has ended.
    ''' </summary>
    Private Sub StopAction()
        _timer.Stop()
        _generation += 1
        _events = Nothing
        _idlePending = False
    End Sub

    ''' <summary>Runs events until a pose with a delay, then lets the timer resume.</summary>
    Private Sub RunEvents()
        ' A PoseChanged handler may start or stop an action; the check after ShowPose then returns
        ' without touching the new run.
        Dim generation As Integer = _generation
        While _eventIndex < _events.Count
            Dim ev As ActEvent = _events(_eventIndex)
            _eventIndex += 1
            Select Case ev.Type
                Case ActEvent.Kind.Pose
                    ShowPose(ev.PoseId)
                    If generation <> _generation Then Return
                    ' A zero delay moves straight on, so consecutive zero-delay poses each raise
                    ' PoseChanged within one call.
                    If ev.DelayMs > 0 Then
                        _timer.Interval = ev.DelayMs
                        _timer.Start()
                        Return
                    End If
                Case ActEvent.Kind.Sound
                    ' Sound ids outside the loaded sounds are skipped; a sound takes no time, so
                    ' the loop continues at once.
                    If ev.SoundId >= 0 AndAlso ev.SoundId < _sounds.Count Then
                        FrontierSoundHub.TryPlay(_soundOwner, _sounds(ev.SoundId))
                    End If
                ' An end event finishes the action even if events follow it.
                Case ActEvent.Kind.EndOfAnim
                    Exit While
            End Select
        End While
        FinishAction()
    End Sub

    Private Sub FinishAction()
        ' Read before StopAction, which clears the events but leaves this id.
        Dim actionId As Integer = _currentActionId
        StopAction()
        ' Set before ActionFinished is raised, so handlers already see IsHidden after action 3 or
        ' 31.
        If HideActionIds.Contains(actionId) Then _IsHidden = True
        ' Captured after StopAction's bump, so a handler that plays an action cancels the idle
        ' restart below.
        Dim generation As Integer = _generation
        RaiseEvent ActionFinished(actionId)

        ' The idle action restarts from the timer, so an idle action without delays cannot recurse.
        If generation = _generation AndAlso _playbackRunning AndAlso AutoIdleEnabled AndAlso Not _IsHidden AndAlso
           _actions.ContainsKey(IdleActionId) Then
            ' Idle is played from the next tick without interrupt, which proceeds because
            ' StopAction above cleared _events.
            _idlePending = True
            _timer.Interval = 1
            _timer.Start()
        End If
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        ' Stopping first makes every tick one-shot; RunEvents or FinishAction start it again when
        ' needed.
        _timer.Stop()
        If _idlePending Then
            _idlePending = False
            PlayAction(IdleActionId, False)
        ElseIf _events IsNot Nothing Then
            RunEvents()
        End If
    End Sub

    Private Sub ShowPose(poseId As Integer)
        _CurrentPoseId = poseId
        RaiseEvent PoseChanged(poseId)
    End Sub

#End Region

#Region "Drawing"

    ''' <summary>Draws the pose scaled to rect; an id out of range draws nothing.</summary>
    Public Sub DrawPoseInto(g As Graphics, poseId As Integer, rect As Rectangle)
        ' Zero or negative sizes return before a Bitmap is created with them.
        If poseId < 0 OrElse poseId >= _poses.Count OrElse rect.Width <= 0 OrElse rect.Height <= 0 Then Return

        ' Only pose and size form the key, e.g. 2|40x30; colour key and tolerance are not in it,
        ' so changing them shows only after InvalidateRenderCache.
        Dim key As String = poseId & "|" & rect.Width & "x" & rect.Height
        Dim bmp As Bitmap = Nothing
        If Not _renderCache.TryGetValue(key, bmp) Then
            bmp = RenderPose(poseId, rect.Size)
            _renderCache(key) = bmp
        End If
        g.DrawImage(bmp, rect)
    End Sub

    Private Function RenderPose(poseId As Integer, size As Size) As Bitmap
        Dim bmp As New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
        Using ms As New MemoryStream(_poses(poseId)), img As Image = Image.FromStream(ms), g As Graphics = Graphics.FromImage(bmp)
            ' Nearest-neighbour sampling copies source pixels without blending, so a flat key
            ' colour stays exact for ApplyColorKey.
            g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            g.DrawImage(img, New Rectangle(Point.Empty, size))
        End Using
        ' Color.Empty turns the key off.
        If TransparencyColor <> Color.Empty Then ApplyColorKey(bmp)
        Return bmp
    End Function

    ''' <summary>Pixels whose R, G and B each lie within the tolerance of the key lose their alpha.</summary>
    Private Sub ApplyColorKey(bmp As Bitmap)
        Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim data As BitmapData = bmp.LockBits(rect, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Try
            ' At 32 bits per pixel each Integer is one pixel; a 40-pixel row has stride 160, i.e.
            ' 40 Integers.
            Dim pixels(data.Stride * data.Height \ 4 - 1) As Integer
            Runtime.InteropServices.Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
            Dim tol As Integer = TransparencyTolerance
            For i As Integer = 0 To pixels.Length - 1
                Dim c As Color = Color.FromArgb(pixels(i))
                ' Channels are compared separately: key (250,5,5) clears pure red (255,0,0) at
                ' tolerance 5, each difference being 5, but not at tolerance 0.
                If Math.Abs(CInt(c.R) - TransparencyColor.R) <= tol AndAlso
                   Math.Abs(CInt(c.G) - TransparencyColor.G) <= tol AndAlso
                   Math.Abs(CInt(c.B) - TransparencyColor.B) <= tol Then
                    ' Keeps R, G and B and zeroes only the alpha byte.
                    pixels(i) = pixels(i) And &HFFFFFF
                End If
            Next
            Runtime.InteropServices.Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
        Finally
            bmp.UnlockBits(data)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes every cached bitmap, so the next DrawPoseInto renders again with the current
    ''' colour-key settings.
    ''' </summary>
    Public Sub InvalidateRenderCache()
        For Each bmp As Bitmap In _renderCache.Values
            bmp.Dispose()
        Next
        _renderCache.Clear()
    End Sub

#End Region

    ''' <summary>
    ''' Playback stops before the timer is disposed; the pose and sound byte arrays need no
    ''' disposal.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StopAutoPlayback()
        _timer.Dispose()
        InvalidateRenderCache()
    End Sub

End Class
