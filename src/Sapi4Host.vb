' Runs one background STA worker that creates a COM text-to-speech object by ProgID, then takes
' speak requests from a locked queue one at a time. Callers on any thread enqueue through Speak,
' which first blocks until the worker has finished its creation attempt. For each item the worker
' changes the voice mode only when the requested GUID differs from the last one applied. It then
' speaks and reports the item's token back to the owner control through BeginInvoke. Dispose sets
' a quit flag and pulses the monitor so the loop ends and the COM object is released on the worker
' thread.
Imports System.Threading

' =============================================================================
' Sapi4Host - serializes SAPI4 (Microsoft TTS) work onto a single STA thread.
'
' Speech is played through Speech.VoiceText on one thread. Mode selection
' uses GUID matching over CountEngines, falling back to setting TTSModeID.
' =============================================================================
Friend NotInheritable Class Sapi4Host
    Implements IDisposable

    ''' <summary>
    ''' Null GUID or text become empty strings, so the worker can Trim and speak them without null
    ''' checks.
    ''' </summary>
    Private NotInheritable Class SpeakItem
        Public ReadOnly Token As Integer
        Public ReadOnly ModeGuid As String
        Public ReadOnly Text As String
        Public Sub New(token As Integer, modeGuid As String, text As String)
            Me.Token = token
            Me.ModeGuid = If(modeGuid, "")
            Me.Text = If(text, "")
        End Sub
    End Class

    ''' <summary>
    ''' Receives completion callbacks by late-bound name, and its handle supplies the UI thread that
    ''' the callbacks are marshalled to.
    ''' </summary>
    Private ReadOnly _owner As Control
    Private _thread As Thread
    ''' <summary>
    ''' Guards _queue and _quit and is the monitor the worker waits on, so each change to them is
    ''' followed by a Pulse.
    ''' </summary>
    Private ReadOnly _lock As New Object()
    Private ReadOnly _queue As New Queue(Of SpeakItem)()
    Private _quit As Boolean = False
    ''' <summary>
    ''' Set once creation has finished, whether it worked or not, and never reset, so later Speak
    ''' calls do not block.
    ''' </summary>
    Private ReadOnly _readyEvent As New ManualResetEvent(False)

    Private _createAttempted As Boolean = False
    Private _createSucceeded As Boolean = False
    Private _ttsObj As Object = Nothing
    ''' <summary>
    ''' An empty requested GUID leaves the current mode in place; the comparison ignores case, so
    ''' "ABC" after "abc" skips reselection.
    ''' </summary>
    Private _lastModeGuid As String = ""

    Public Sub New(owner As Control)
        _owner = owner
        StartThread()
    End Sub

    Private Sub StartThread()
        _thread = New Thread(AddressOf ThreadMain)
        _thread.IsBackground = True
        ' The apartment must be set before Start; the engine is then created, used and released on
        ' this thread.
        _thread.SetApartmentState(ApartmentState.STA)
        _thread.Start()
    End Sub

    ''' <summary>
    ''' Waits until the worker has tried to create the engine. Returns False when there is none; else
    ''' the text is queued, and its end reaches the owner's Sapi4_SpeechEnded(token).
    ''' </summary>
    Public Function Speak(token As Integer, modeGuid As String, text As String) As Boolean
        _readyEvent.WaitOne()
        ' The flag was written before the event was set, so its value is final here.
        If Not _createSucceeded Then Return False
        SyncLock _lock
            _queue.Enqueue(New SpeakItem(token, modeGuid, text))
            Monitor.Pulse(_lock)
        End SyncLock
        Return True
    End Function

    ''' <summary>Clears waiting items and stops the current speech.</summary>
    Public Sub StopAll()
        SyncLock _lock
            _queue.Clear()
            ' The worker wakes, finds the queue empty and waits again.
            Monitor.Pulse(_lock)
        End SyncLock

        Try
            If _ttsObj IsNot Nothing Then
                Try
                    ' Runs on the caller's thread, so it can reach the engine while the worker is
                    ' inside Speak; any exception is swallowed.
                    CallByName(_ttsObj, "StopAll", CallType.Method)
                Catch
                End Try
            End If
        Catch
        End Try
    End Sub

    Private Sub EnsureCreated()
        SyncLock _lock
            If _createAttempted Then Return
            _createAttempted = True
        End SyncLock
    End Sub

    Private Sub ThreadMain()
        Try
            Try
                ' The Finally sets the event even if creation throws, so Speak callers are never
                ' left waiting.
                _ttsObj = CreateTts()
                _createSucceeded = (_ttsObj IsNot Nothing)
            Catch
                _ttsObj = Nothing
                _createSucceeded = False
            End Try
        Finally
            _readyEvent.Set()
        End Try

        While True
            Dim item As SpeakItem = Nothing
            SyncLock _lock
                ' Re-checks after each wake, because StopAll can pulse with nothing queued.
                While Not _quit AndAlso _queue.Count = 0
                    Monitor.Wait(_lock)
                End While
                ' Quit wins over queued items, so pending text is dropped without end callbacks.
                If _quit Then Exit While
                item = _queue.Dequeue()
            End SyncLock

            If item IsNot Nothing Then
                HandleSpeak(item)
            End If
        End While

        ' The engine is released on its own thread, before that thread's apartment ends.
        Dim tts As Object = _ttsObj
        If tts IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(tts) Then Runtime.InteropServices.Marshal.ReleaseComObject(tts)
    End Sub

    Private Function CreateTts() As Object
        ' A Nothing result makes every Speak return False.
        Dim dllTts As Object = TryCreateProgId("Speech.VoiceText")
        If dllTts IsNot Nothing Then
            Try
                CallByName(dllTts, "Enabled", CallType.Set, True)
            Catch
            End Try
            Return dllTts
        End If
        Return Nothing
    End Function

    Private Shared Function TryCreateProgId(progId As String) As Object
        Try
            Dim t As Type = Type.GetTypeFromProgID(progId, False)
            If t Is Nothing Then Return Nothing
            Return Activator.CreateInstance(t)
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub HandleSpeak(item As SpeakItem)
        If _ttsObj Is Nothing Then
            PostEnded(item.Token)
            Return
        End If

        Try
            Dim modeGuid As String = item.ModeGuid.Trim()
            If modeGuid.Length > 0 AndAlso
               Not String.Equals(modeGuid, _lastModeGuid, StringComparison.OrdinalIgnoreCase) Then
                TrySelectModeByGuid(_ttsObj, modeGuid)
                _lastModeGuid = modeGuid
            End If

            ' Both success and failure post the end, so each dequeued token gets exactly one
            ' callback.
            CallByName(_ttsObj, "Speak", CallType.Method, item.Text)
            PostEnded(item.Token)
        Catch
            PostEnded(item.Token)
        End Try
    End Sub

    Private Shared Function TrySelectModeByGuid(tts As Object, targetGuid As String) As Boolean
        targetGuid = If(targetGuid, "").Trim().ToLowerInvariant()
        Dim count As Integer = -1
        Try
            count = CInt(CallByName(tts, "CountEngines", CallType.Get))
        Catch
            count = -1
        End Try

        If count >= 0 Then
            ' Indices 0 through count inclusive are tried; an index that throws is skipped, and
            ' the first match is selected.
            For i As Integer = 0 To count
                Try
                    Dim id As String = CStr(CallByName(tts, "ModeID", CallType.Method, i))
                    If id IsNot Nothing AndAlso id.Trim().ToLowerInvariant() = targetGuid Then
                        CallByName(tts, "Select", CallType.Method, i)
                        Return True
                    End If
                Catch
                End Try
            Next
        End If

        ' Reached when CountEngines fails or no index matched; the lowercased GUID is assigned
        ' directly.
        Try
            CallByName(tts, "TTSModeID", CallType.Set, targetGuid)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Sub PostEnded(token As Integer)
        If _owner Is Nothing OrElse _owner.IsDisposed Then Return
        Try
            If _owner.InvokeRequired Then
                ' BeginInvoke posts the callback without waiting, so the worker never blocks on
                ' the UI thread.
                _owner.BeginInvoke(New Action(Of Integer)(AddressOf OwnerSpeechEnded), token)
            Else
                OwnerSpeechEnded(token)
            End If
        Catch
        End Try
    End Sub

    Private Sub OwnerSpeechEnded(token As Integer)
        Try
            CallByName(_owner, "Sapi4_SpeechEnded", CallType.Method, token)
        Catch
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _lock
            _quit = True
            Monitor.Pulse(_lock)
        End SyncLock

        Try
            ' Waits at most 250 ms; if the worker is still speaking, Dispose returns anyway.
            If _thread IsNot Nothing Then _thread.Join(250)
        Catch
        End Try

        ' Only this field is cleared; the COM release itself happens on the worker after its loop
        ' ends.
        _ttsObj = Nothing
    End Sub

End Class
