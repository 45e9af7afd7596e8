Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Windows.Forms.Design

Partial Public Class FrontierActorControl

#Region "Sound Stuff"
    ''' <summary>
    ''' -1 is an Integer, so this binds to Speak(String, Integer), not the WAV overload.
    ''' </summary>
    Public Function Speak(text As String) As Integer
        ' Default: no explicit WAV input, use text heuristic
        Return Speak(text, -1)
    End Function

    ''' <summary>
    ''' A String second argument selects this overload; the balloon time then comes from both the
    ''' text and the WAV length.
    ''' </summary>
    Public Function Speak(text As String, wavPath As String) As Integer
        ' Convenience: WAV input + auto timing (no explicit durationMs)
        Return SpeakWave(text, wavPath, -1)
    End Function

    ''' <summary>
    ''' Returns the speak token, or 0 in the designer. A non-blank path that does not resolve to a
    ''' file throws FileNotFoundException before anything is queued.
    ''' </summary>
    Public Function SpeakWave(text As String,
                               wavPath As String,
                               Optional durationMs As Integer = -1) As Integer
        ' Non-blocking wav-backed speak request.
        If IsInDesigner() Then Return 0

        If wavPath Is Nothing Then wavPath = ""
        wavPath = wavPath.Trim()

        Dim wavBytes As Byte() = Nothing
        If wavPath.Length > 0 Then
            Dim resolved As String = ResolvePath(wavPath)
            If Not File.Exists(resolved) Then
                Throw New FileNotFoundException("WAV file not found.", resolved)
            End If
            ' The whole file is read on the calling thread, and relative paths are based on the
            ' application folder.
            wavBytes = File.ReadAllBytes(resolved)
            wavPath = resolved
        End If

        ' Assign unique token for this request, atomically, as callers may be on several threads.
        Dim token As Integer = Threading.Interlocked.Increment(_nextSpeakToken) - 1

        ' Resolve duration once, up front (avoid recomputation later).
        Dim d As Integer = durationMs
        ' Zero or negative means auto. Example: a 10-character line gives 4000 ms, but a 6-second
        ' WAV gives 6250 ms, so 6250 is used.
        If d <= 0 Then
            ' Base auto duration from text heuristic
            d = GetAutoSpeakDurationMs(text)

            ' If WAV length is longer, ensure the balloon lasts at least as long as the sound.
            Dim wavMs As Integer = GetWaveDurationMs(wavBytes)
            If wavMs > d Then
                d = wavMs
            End If
        End If

        ' Every request is one final page, so HideBalloon raises SpeakFinished for each of them.
        Dim req As New SpeakRequest(text, d, token, True, wavBytes, wavPath)

        SyncLock _speakQueue
            _speakQueue.Enqueue(req)
        End SyncLock

        ' May be called from any thread; ProcessSpeakQueue marshals itself onto the UI thread.
        ProcessSpeakQueue()
        Return token
    End Function

    ''' <summary>
    ''' Same as SpeakWave but with no sound; Speak(text) ends up here.
    ''' </summary>
    Public Function Speak(text As String,
          Optional durationMs As Integer = -1) As Integer
        ' Non-blocking queued speak request.
        If IsInDesigner() Then Return 0

        ' Assign unique token for this request, atomically, as callers may be on several threads.
        Dim token As Integer = Threading.Interlocked.Increment(_nextSpeakToken) - 1

        ' Resolve duration once, up front (avoid recomputation later).
        Dim d As Integer = durationMs
        If d <= 0 Then
            d = GetAutoSpeakDurationMs(text)
        End If

        Dim req As New SpeakRequest(text, d, token, True)

        SyncLock _speakQueue
            _speakQueue.Enqueue(req)
        End SyncLock

        ProcessSpeakQueue()
        Return token
    End Function

    ''' <summary>
    ''' Blocks the calling thread. A negative timeoutMs waits without limit; on timeout the method
    ''' returns and the request stays queued or showing.
    ''' </summary>
    Public Sub SpeakBlocking(text As String,
                              Optional durationMs As Integer = -1,
                              Optional timeoutMs As Integer = -1)
        ' Queue the speak request and wait until it finishes (or times out).
        Dim token As Integer = Speak(text, durationMs)
        ' A zero token means design time; nothing was queued, so there is nothing to wait for.
        If token = 0 Then Exit Sub

        ' Use existing SpeakFinished / _pendingWaitEvents infrastructure, one event per token.
        Dim mre As New Threading.ManualResetEvent(False)
        SyncLock _pendingWaitEvents
            _pendingWaitEvents(token) = mre
        End SyncLock

        AddHandler SpeakFinished, AddressOf SpeakFinished_WaitShim
        Try
            If Not Me.InvokeRequired Then
                ' On the UI thread the wait pumps messages, so the hide timer can end the request.
                Dim clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
                While Not mre.WaitOne(10) AndAlso (timeoutMs < 0 OrElse clock.ElapsedMilliseconds < timeoutMs)
                    Application.DoEvents()
                End While
            ElseIf timeoutMs < 0 Then
                mre.WaitOne()
            Else
                mre.WaitOne(timeoutMs, False)
            End If
        Finally
            ' Removed and cleared in Finally so a timed-out wait leaves no handler or event
            ' behind.
            RemoveHandler SpeakFinished, AddressOf SpeakFinished_WaitShim
            SyncLock _pendingWaitEvents
                _pendingWaitEvents.Remove(token)
            End SyncLock
        End Try
    End Sub

    Private Sub SpeakFinished_WaitShim(token As Integer)
        ' The token is looked up because SpeakFinished fires for every request, not only the
        ' awaited ones.
        SyncLock _pendingWaitEvents
            Dim mre As Threading.ManualResetEvent = Nothing
            If _pendingWaitEvents.TryGetValue(token, mre) Then
                mre.Set()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The only consumer of the queue. It runs on the UI thread and starts at most one request,
    ''' guarded by _isSpeaking.
    ''' </summary>
    Private Sub ProcessSpeakQueue()
        ' Always run on the UI thread.
        If Me.IsDisposed Then Exit Sub

        If Me.InvokeRequired Then
            ' If BeginInvoke fails (for example, before the handle exists), the request stays
            ' queued until the next call.
            Try
                ' Use BeginInvoke so we don't block other threads.
                Me.BeginInvoke(New MethodInvoker(AddressOf ProcessSpeakQueue))
            Catch
            End Try
            Exit Sub
        End If

        ' If we are already speaking, do nothing; we'll be re-invoked at the
        ' end of the current speak via BalloonHideTimer_Tick.
        If _isSpeaking Then Exit Sub

        ' Dequeue next request if any.
        Dim req As SpeakRequest = Nothing
        SyncLock _speakQueue
            If _speakQueue.Count > 0 Then
                req = _speakQueue.Dequeue()
            End If
        End SyncLock

        If req Is Nothing Then Exit Sub

        ' Activate this request.
        _isSpeaking = True
        ' HideBalloon and StopSpeakingInternal read these fields, so they must be set before
        ' either timer starts.
        _currentSpeakToken = req.Token
        _currentSpeakIsFinalPage = req.IsFinalPage

        EnsureBalloonCreated()

        ' Stop any previous scroller and start a fresh one for this request.
        _balloon.StopScrolling()
        ' StopScrolling comes first so the previous request's text does not keep scrolling into
        ' this one.
        _balloon.SetScrollingText(req.Text, req.DurationMs)

        If req.WavBytes IsNot Nothing AndAlso req.WavBytes.Length > 0 Then
            ' Accessing Handle creates the window handle if it does not exist yet.
            FrontierSoundHub.TryPlay(Me.Handle, req.WavBytes, 100, 0, False)
        ElseIf _optionalSapi4 Then
            If _sapi4 Is Nothing Then _sapi4 = New Sapi4Host(Me)
            Dim modeGuid As String = Nothing
            If Not _sapi4ModeByCharacter.TryGetValue(CharacterName, modeGuid) Then modeGuid = Sapi4DefaultModeGuid
            If _sapi4.Speak(req.Token, modeGuid, req.Text) Then _sapi4SpeakingToken = req.Token
        End If

        ' Positioned before Show so the balloon never appears at its default spot first.
        UpdateBalloonPosition()

        If Not _balloon.Visible Then
            _balloon.Show()
        End If

        _balloon.BringToFront()

        ' The track timer keeps running while requests follow one another; HideBalloon stops it
        ' between them.
        If Not _balloonTrackTimer.Enabled Then
            _balloonTrackTimer.Start()
        End If

        ' Timer in ms BEFORE starting it.
        _balloonHideTimer.Stop()
        Dim d As Integer = req.DurationMs
        ' Fallback only: both Speak overloads already store a positive duration.
        If d <= 0 Then
            d = GetAutoSpeakDurationMs(req.Text)
        End If

        ' Clamp.
        If d < 250 Then d = 250
        ' Clamped to 250..600000 ms. The 250 ms floor keeps Interval positive, which Timer
        ' requires.
        If d > 600000 Then d = 600000   'max 10 minutes

        _balloonHideTimer.Interval = d
        _balloonHideTimer.Start()
    End Sub


    ''' <summary>
    ''' Used only for timing. Any parse problem returns 0, so the text-based duration wins.
    ''' </summary>
    Private Shared Function GetWaveDurationMs(wavBytes() As Byte) As Integer
        ' Best-effort duration from WAV PCM data.
        ' Returns 0 if unknown/unsupported.
        If wavBytes Is Nothing OrElse wavBytes.Length < 44 Then Return 0

        Try
            ' Must be RIFF/WAVE
            If System.Text.Encoding.ASCII.GetString(wavBytes, 0, 4) <> "RIFF" Then Return 0
            If System.Text.Encoding.ASCII.GetString(wavBytes, 8, 4) <> "WAVE" Then Return 0

            Dim pos As Integer = 12
            Dim byteRate As Integer = 0
            Dim dataLen As Integer = 0

            ' Parse chunks until data found.
            While pos + 8 <= wavBytes.Length
                Dim id As String = System.Text.Encoding.ASCII.GetString(wavBytes, pos, 4)
                Dim size As Integer = BitConverter.ToInt32(wavBytes, pos + 4)
                pos += 8

                ' A negative or oversized chunk size stops the scan. If data was not reached, the
                ' result is 0.
                If size < 0 OrElse pos + size > wavBytes.Length Then
                    ' Header says more than we have; give up.
                    ' (keeps us safe if the file is truncated)
                    Exit While
                End If

                If id = "fmt " Then
                    ' fmt chunk layout: audioFormat(2), channels(2), sampleRate(4), byteRate(4), ...
                    If size >= 16 Then
                        ' byteRate sits 8 bytes into the fmt body, after format, channels and
                        ' sample rate.
                        byteRate = BitConverter.ToInt32(wavBytes, pos + 8)
                    End If
                ElseIf id = "data" Then
                    dataLen = size
                    Exit While
                End If

                ' Advance to next chunk (chunks are word-aligned)
                pos += size
                ' RIFF pads odd-sized chunks with one byte that is not counted in size.
                If (size Mod 2) <> 0 Then pos += 1
            End While

            If byteRate <= 0 OrElse dataLen <= 0 Then Return 0

            ' Example: 176400 data bytes at a byteRate of 44100 is 4 s; 4000 ms plus the pad
            ' returns 4250.
            Dim seconds As Double = CDbl(dataLen) / CDbl(byteRate)
            Dim ms As Integer = CInt(Math.Ceiling(seconds * 1000.0R))

            ' Small pad so we don't close on the last syllable.
            ' (Also helps absorb device start latency / jitter.)
            ms += 250

            Return ms
        Catch
            Return 0
        End Try
    End Function

    ' --------- BALLOON HELPERS ----------

    Private Sub InitBalloonSupport()
        ' Only one timer used to track control motion; no MessageTimer.
        _balloonTrackTimer.Interval = 33
        ' The 33 ms interval gives roughly 30 position updates per second.
        AddHandler _balloonTrackTimer.Tick, AddressOf BalloonTrackTimer_Tick

        ' The hide timer's interval is set for each request in ProcessSpeakQueue.
        AddHandler _balloonHideTimer.Tick, AddressOf BalloonHideTimer_Tick
    End Sub

    ''' <summary>
    ''' Ensure the shared Balloon instance exists and is parented to this form.
    ''' </summary>
    Private Sub EnsureBalloonCreated()
        ' The balloon is recreated after it has been closed, because Balloon_FormClosed clears the
        ' field.
        If _balloon Is Nothing OrElse _balloon.IsDisposed Then
            _balloon = New Balloon()

            ' Parent to the form so we don’t need control-focus coordinates.
            Dim f = FindForm()
            If f IsNot Nothing Then
                ' As an owned form it minimizes and closes with the host and stays above it.
                ' Without a form yet, it is unowned.
                f.AddOwnedForm(_balloon)
            End If

            AddHandler _balloon.FormClosed, AddressOf Balloon_FormClosed
        End If
    End Sub

    Private Sub Balloon_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' Clear the reference once the balloon has closed.
        _balloon = Nothing
    End Sub

    Private Sub BalloonHideTimer_Tick(sender As Object, e As EventArgs)

        ' One-shot: time to hide.
        _balloonHideTimer.Stop()
        ' A request whose speech still runs waits for Sapi4_SpeechEnded.
        If _sapi4SpeakingToken <> 0 AndAlso _sapi4SpeakingToken = _currentSpeakToken Then Exit Sub
        ' HideBalloon also advances the queue, so each tick ends exactly one request.
        HideBalloon()
    End Sub

    ''' <summary>
    ''' Called by name from Sapi4Host when a request's speech ends. A request whose hide timer has
    ''' already fired ends here; otherwise its timer ends it.
    ''' </summary>
    Public Sub Sapi4_SpeechEnded(token As Integer)
        If token <> _sapi4SpeakingToken Then Exit Sub
        _sapi4SpeakingToken = 0
        If token = _currentSpeakToken AndAlso Not _balloonHideTimer.Enabled Then HideBalloon()
    End Sub

    Private Sub HideBalloon()
        ' Stop the tracking timer and hide the balloon.
        ' If the balloon is gone, the request still ends below: SpeakFinished is raised and the
        ' queue advances.
        If _balloon IsNot Nothing AndAlso Not _balloon.IsDisposed Then
            _balloon.StopScrolling()
            _balloon.SignalHidden()

            If _balloon.Visible Then _balloon.Hide()
        End If
        _balloonTrackTimer.Stop()

        ' CAPTURE what we need *before* we clear token / flags.
        Dim token As Integer = _currentSpeakToken
        Dim finalPage As Boolean = _currentSpeakIsFinalPage

        ' Clear the "speaking" lock so the next queued request can be processed.
        _isSpeaking = False
        _currentSpeakToken = 0
        _currentSpeakIsFinalPage = False

        ' Now fire SpeakFinished for the request that just ended.
        If finalPage Then
            ' A handler that calls Speak starts the next queued request itself; the call below
            ' then finds _isSpeaking set and returns.
            RaiseEvent SpeakFinished(token)
        End If

        ' Finally, process any remaining queued speak requests.
        ProcessSpeakQueue()
    End Sub

    Private Sub BalloonTrackTimer_Tick(sender As Object, e As EventArgs)
        ' If the balloon was torn down or control invisible, shut down gracefully.
        If _balloon Is Nothing OrElse _balloon.IsDisposed Then
            _balloonTrackTimer.Stop()
            Exit Sub
        End If

        ' A hidden or zero-size control ends the current speak early, still raising SpeakFinished
        ' and moving on.
        If Not (Visible AndAlso Width > 0 AndAlso Height > 0) Then
            HideBalloon()
            Exit Sub
        End If

        ' Check the form is visible and not minimized
        Dim f = FindForm()
        ' The same happens for a hidden or minimized form.
        If f Is Nothing OrElse Not f.Visible OrElse f.WindowState = FormWindowState.Minimized Then
            HideBalloon()
            Exit Sub
        End If

        ' Keep balloon glued above the control as it moves.
        UpdateBalloonPosition()
    End Sub

    Private Sub UpdateBalloonPosition()
        If _balloon Is Nothing OrElse _balloon.IsDisposed Then Exit Sub

        Dim controlScreenPos As Point = PointToScreen(New Point(0, 0))

        ' Center horizontally over the control, sit just above it.
        Dim x As Integer = controlScreenPos.X + Width \ 2 - _balloon.Width \ 2
        ' Net effect: the balloon's bottom edge sits 2 px above the control's top (-8 + 6).
        Dim y As Integer = controlScreenPos.Y - _balloon.Height - 8 + 6

        ' Keep on the same screen as the control.
        Dim actorScreen = Screen.FromControl(Me)
        Dim wa = actorScreen.WorkingArea

        If x < wa.Left Then x = wa.Left
        If x + _balloon.Width > wa.Right Then x = wa.Right - _balloon.Width
        If y < wa.Top Then
            ' If no room above, slide below the control.
            y = controlScreenPos.Y + Height + 8
        End If

        _balloon.Location = New Point(x, y)
    End Sub

    ''' <summary>
    ''' Length is measured after trimming and removing line breaks: under 12 gives 4000, 12 to 24
    ''' gives 5000, over 24 gives 6500. "Hello there!" has 12 characters, so 5000.
    ''' </summary>
    Private Shared Function GetAutoSpeakDurationMs(text As String) As Integer
        ' Light-touch heuristic: short lines are legible for ~4s,
        ' longer lines get a bit more, but capped so it's not annoying.
        Dim t As String = ""
        If text IsNot Nothing Then t = text.Trim()

        ' Remove line endings for measurement.
        t = t.Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbCr, "")

        If t.Length < 12 Then
            Return 4000            ' short quips / pick-me style
        ElseIf t.Length > 24 Then
            Return 6500            ' longer explanation - give them a bit more time.
        Else
            Return 5000            ' normal mid-length message
        End If
    End Function

#End Region

    Public Enum ActorDragMode
        ContainedInParent
        ''' <summary>
        ''' In FreeRoamForm, dragging and ScalePercent move and resize the top-level form instead of
        ''' only the control.
        ''' </summary>
        FreeRoamForm ' Caller to call After the property settings
    End Enum

    ' ========= Public API: Engine / file =========

    <Browsable(False)>
    Public ReadOnly Property Engine As ActEngine
        Get
            Return _engine
        End Get
    End Property

    <Category("Actor")>
    <Description("Path to the .ACT file to load. Can be absolute or relative to the application folder.")>
    <Editor(GetType(FileNameEditor), GetType(System.Drawing.Design.UITypeEditor))>
    <RefreshProperties(RefreshProperties.All)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property SourceFile As String
        Get
            Return _sourceFile
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            ' The compare ignores case, so changing only letter case does not reload.
            If String.Equals(_sourceFile, value, StringComparison.OrdinalIgnoreCase) Then Exit Property

            _sourceFile = value

            If IsInDesigner() Then
                ' Design-time: DO NOT touch the engine at all
                InvalidateDesignPreview()
                Invalidate()
                Update()

                ' Reports the change to the designer so the new value is kept and the preview
                ' redrawn.
                Dim cs = TryCast(GetService(GetType(IComponentChangeService)), IComponentChangeService)
                If cs IsNot Nothing Then
                    cs.OnComponentChanged(Me, TypeDescriptor.GetProperties(Me)("SourceFile"), Nothing, value)
                End If

                If Parent IsNot Nothing Then Parent.Invalidate(True)
            Else
                ' At runtime this loads only once the handle exists; otherwise OnCreateControl
                ' does it.
                If IsHandleCreated AndAlso _autoStart AndAlso Not IsInDesigner() Then
                    TryLoadActor()
                End If
            End If
        End Set
    End Property

    <Category("Actor")>
    <DefaultValue(True)>
    <Description("Automatically loads/starts when the control is created/loaded.")>
    Public Property AutoStart As Boolean
        Get
            Return _autoStart
        End Get
        Set(value As Boolean)
            _autoStart = value
        End Set
    End Property

    <Category("Actor")>
    <DefaultValue(True)>
    <Description("If enabled, the engine will loop the idle action when finished.")>
    Public Property AutoIdleEnabled As Boolean
        Get
            Return _autoIdle
        End Get
        Set(value As Boolean)
            _autoIdle = value
            ' Applied to a loaded engine at once; TryLoadActor copies it into later loads.
            If _engine IsNot Nothing Then _engine.AutoIdleEnabled = value
        End Set
    End Property

    <Category("Appearance")>
    <DefaultValue(True)>
    <Description("If True, the control paints its parent behind it to simulate transparency (useful over images).")>
    Public Property TransparentBackground As Boolean
        Get
            Return _transparentBackground
        End Get
        Set(value As Boolean)
            _transparentBackground = value
            If value Then BackColor = Color.Transparent
            Invalidate()
        End Set
    End Property

    <Category("Actor")>
    <DefaultValue(True)>
    <Description("Enable dragging at runtime.")>
    Public Property DragEnabled As Boolean
        Get
            Return _dragEnabled
        End Get
        Set(value As Boolean)
            _dragEnabled = value
            If Not value Then
                _dragging = False
                ' Ends a drag in progress at once.
                Capture = False
            End If
        End Set
    End Property

    <Category("Actor")>
    <DefaultValue(GetType(ActorDragMode), "ContainedInParent")>
    <Description("Drag behavior. ContainedInParent drags the control within its parent; FreeRoamForm drags the top-level form (you do this yourself!")>
    Public Property DragMode As ActorDragMode
        Get
            Return _dragMode
        End Get
        Set(value As ActorDragMode)
            _dragMode = value
        End Set
    End Property

    ' ========= Public API: Transport =========

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        ' Guard: never let the auto-load path run in the designer.
        If _autoStart AndAlso Not IsInDesigner() Then TryLoadActor()
    End Sub

    Private Sub FrontierActorControl_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        CleanupEngine()
        CleanupDesignPreview()
        If _sapi4 IsNot Nothing Then _sapi4.Dispose()
    End Sub

    Private Sub CleanupEngine()
        Try
            If _engine IsNot Nothing Then
                RemoveHandler _engine.PoseChanged, AddressOf Engine_PoseChanged
                RemoveHandler _engine.ActionStarted, AddressOf Engine_ActionStarted
                RemoveHandler _engine.ActionFinished, AddressOf Engine_ActionFinished
                _engine.Dispose()
                _engine = Nothing
            End If
        Catch
        End Try
    End Sub

    Private Sub CleanupDesignPreview()
        Try
            If _designPreviewBmp IsNot Nothing Then
                _designPreviewBmp.Dispose()
                _designPreviewBmp = Nothing
            End If
        Catch
        End Try

        _designPreviewKey = ""
        _designPreviewValid = False
    End Sub

    Private Sub InvalidateDesignPreview()
        _designPreviewValid = False
        ' keep _designPreviewBmp to avoid flicker; EnsureDesignPreview() will rebuild as needed
    End Sub

    Public Sub Reload()
        If IsInDesigner() Then Exit Sub
        TryLoadActor()
    End Sub

    Public Sub PlayAction(actionId As Integer)
        If _engine Is Nothing Then Exit Sub
        _engine.PlayAction(actionId, True)
    End Sub

    Public Sub StopPlayback()
        If _engine IsNot Nothing Then
            _engine.StopAutoPlayback()
        End If

        ' Stop any sounds tied to this control/handle.
        FrontierSoundHub.StopAll()

        Invalidate()
    End Sub

    Public Sub PlayIdle()
        If _engine Is Nothing Then Exit Sub
        _engine.PlayIdle()
    End Sub

    ' Pick a random action and play it (never hide/show).
    Public Sub Animate()
        If _engine Is Nothing Then Exit Sub

        Dim ids() As Integer = _engine.GetActions()
        If ids Is Nothing OrElse ids.Length = 0 Then Exit Sub

        ' Ids 1, 2, 3, 31 and 32 are never picked; the show and hide ids are among them.
        Dim toHideShow As New HashSet(Of Integer)({1, 2, 3, 31, 32})

        ' Filter to allowed actions
        Dim candidates As New List(Of Integer)(ids.Length)
        For Each a In ids
            If Not toHideShow.Contains(a) Then candidates.Add(a)
        Next
        If candidates.Count = 0 Then Exit Sub

        ' Choose one
        Dim pick As Integer = candidates(_rng.Next(0, candidates.Count))
        _engine.PlayAction(pick, True)
    End Sub

    <Category("Actor")>
    <DefaultValue(True)>
    <Description("If True, the WinForms control becomes Visible=False after a hide action completes, and Visible=True when a show action starts.")>
    Public Property HideControlWhenHidden As Boolean
        Get
            Return _hideControlWhenHidden
        End Get
        Set(value As Boolean)
            _hideControlWhenHidden = value
        End Set
    End Property

    ' Play the "show" action.
    Public Sub ShowActor()
        ' Visible is set before the action starts so the show animation can be seen.
        If _hideControlWhenHidden Then
            _pendingWinFormsHide = False
            If Not Visible Then
                Visible = True
            End If
        End If

        ' common convention:
        ' hide=31, show=32 and sometimes hide=3, show=2
        PlayAction(32)
    End Sub

    Public Sub HideActor()
        ' The flag lets Engine_ActionFinished set Visible = False when the hide action completes.
        If _hideControlWhenHidden Then _pendingWinFormsHide = True
        ' common convention:
        ' hide=31, show=32 and sometimes hide=3, show=2
        PlayAction(31)
    End Sub

    Public Function IsNullOrWhiteSpace(s As String) As Boolean
        ' Avoid dependency on .NETFramework 4.0
        If String.IsNullOrEmpty(s) Then Return True
        ' Treats Nothing, empty and all-space strings alike as blank.
        Return s.Trim().Length = 0
    End Function


    ' ========= Internal load / path / designer helpers =========

    Private Sub TryLoadActor()
        If IsInDesigner() Then Exit Sub

        ' Always dispose any existing engine first
        CleanupEngine()
        Dim resolved As String
        Dim ext As String

        ' A blank path or missing file raises ActorLoadFailed instead of throwing.
        If IsNullOrWhiteSpace(_sourceFile) Then
            RaiseEvent ActorLoadFailed("Source file is blank.")
            Invalidate()
            Exit Sub
        End If

        resolved = ResolvePath(_sourceFile)
        If Not File.Exists(resolved) Then
            RaiseEvent ActorLoadFailed("ACT file not found: " & resolved)
            Invalidate()
            Exit Sub
        End If

        ext = Path.GetExtension(resolved)
        If ext Is Nothing Then ext = ""
        ext = ext.ToLowerInvariant()

        Try
            ' Normal path
            _engine = New ActEngine()
            _engine.SetSoundOwnerHwnd(Me.Handle)
            _engine.AutoIdleEnabled = _autoIdle
            ' If Load throws, the Catch disposes the engine and reports ex.Message.
            _engine.Load(resolved)
            _engine.TransparencyColor = _transparencyColor
            _engine.TransparencyTolerance = _transparencyTolerance

            ' Handlers are attached before StartAutoPlayback so events from the first action are
            ' caught.
            AddHandler _engine.PoseChanged, AddressOf Engine_PoseChanged
            AddHandler _engine.ActionStarted, AddressOf Engine_ActionStarted
            AddHandler _engine.ActionFinished, AddressOf Engine_ActionFinished

            _engine.StartAutoPlayback(_autoIdle)
            RaiseEvent ActorLoaded()

            Invalidate()
        Catch ex As Exception
            CleanupEngine()
            RaiseEvent ActorLoadFailed(ex.Message)
            Invalidate()
        End Try
    End Sub

    ''' <summary>
    ''' Relative paths are based on AppDomain.BaseDirectory, not the current directory.
    ''' </summary>
    Private Shared Function ResolvePath(inputPath As String) As String
        Dim p As String = inputPath.Trim()
        If p.Length = 0 Then Return p
        If Path.IsPathRooted(p) Then Return p
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p)
    End Function

    Private Function IsInDesigner() As Boolean
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Return True
        ' Unlike IsInDesignMode, this checks only this control's Site, not its parents'.
        If Site IsNot Nothing AndAlso Site.DesignMode Then Return True
        Return False
    End Function

    Private Sub EnsureDesignPreview()
        ' Design-time preview: static pose, never animate.
        If Not IsInDesigner() Then Exit Sub

        Dim src As String = _sourceFile
        If String.IsNullOrEmpty(src) Then
            CleanupDesignPreview()
            Exit Sub
        End If

        Dim resolved As String = ResolvePath(src)
        If Not File.Exists(resolved) Then
            CleanupDesignPreview()
            Exit Sub
        End If

        ' Cache key (file + size + write time + control size)
        Dim fi As New FileInfo(resolved)
        ' Because the key includes file length, write time and control size, editing the file or
        ' resizing rebuilds the preview.
        Dim key As String = resolved & "|" & fi.Length.ToString() & "|" & fi.LastWriteTimeUtc.Ticks.ToString() & "|" & Width.ToString() & "x" & Height.ToString()

        If _designPreviewValid AndAlso String.Equals(_designPreviewKey, key, StringComparison.Ordinal) AndAlso _designPreviewBmp IsNot Nothing Then
            Exit Sub
        End If

        CleanupDesignPreview()
        _designPreviewKey = key

        Try
            ' A throwaway engine renders one frame and is disposed; _engine is never created in
            ' the designer.
            Using tmp As New ActEngine()
                tmp.Load(resolved)

                ' Static pose for design
                Dim pid As Integer = tmp.ImageShow
                If pid < 0 Then pid = 0

                ' Match runtime-ish size (avoid zero-size bitmap)
                Dim w As Integer = Math.Max(1, ClientRectangle.Width)
                Dim h As Integer = Math.Max(1, ClientRectangle.Height)

                ' Sized to the client area, because OnPaint draws it unscaled at 0,0.
                Dim bmp As New Bitmap(w, h, Imaging.PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.Transparent)
                    tmp.DrawPoseInto(g, pid, New Rectangle(0, 0, w, h))
                End Using

                _designPreviewBmp = bmp
                _designPreviewValid = True
            End Using
        Catch
            CleanupDesignPreview()
        End Try
    End Sub

    ' ========= Engine event marshaling to UI thread =========

    Private Sub Engine_PoseChanged(poseId As Integer)
        ' PoseChanged is raised on whatever thread the engine uses; only Invalidate is posted to
        ' the UI thread.
        RaiseEvent PoseChanged(poseId)
        If IsHandleCreated AndAlso InvokeRequired Then
            BeginInvoke(CType(Sub() Invalidate(), MethodInvoker))
        Else
            Invalidate()
        End If
    End Sub

    Private Sub Engine_ActionStarted(actionId As Integer)
        ' Ensure control is visible when a SHOW ACTION starts
        If _hideControlWhenHidden AndAlso _showActionIds.Contains(actionId) Then
            _pendingWinFormsHide = False
            If Not Visible Then Visible = True
        End If

        RaiseEvent ActionStarted(actionId)
    End Sub

    Private Sub Engine_ActionFinished(actionId As Integer)
        ' Only a hide requested through HideActor hides the control; Return skips the rest-pose
        ' reset.
        If _hideControlWhenHidden AndAlso _pendingWinFormsHide AndAlso _hideActionIds.Contains(actionId) Then
            _pendingWinFormsHide = False
            Try
                Visible = False
            Catch
            End Try
            RaiseEvent ActionFinished(actionId)
            Return
        End If

        ' If AutoIdle is OFF and we finished a "real" animation,
        ' reset pose back to baseDisplay so we don't mess with the visual
        If Not _autoIdle AndAlso Not _hideActionIds.Contains(actionId) AndAlso Not _showActionIds.Contains(actionId) Then
            Try
                If _engine IsNot Nothing Then _engine.RestPose(False)
            Catch
            End Try
            Try
                Invalidate()
            Catch
            End Try
        End If

        RaiseEvent ActionFinished(actionId)
    End Sub

End Class
