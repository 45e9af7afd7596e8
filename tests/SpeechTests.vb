Imports System.Threading

''' <summary>FrontierActorControl's speech through its Balloon, on a shown form.</summary>
Public Class SpeechTests

    ''' <summary>
    ''' Hosts an actor control at (100, 150) and records each token passed to SpeakFinished, in the
    ''' order the requests end.
    ''' </summary>
    Private Shared Function Speaker(finished As List(Of Integer)) As FrontierActorControl
        Dim a As New FrontierActorControl() With {.Location = New Point(100, 150)}
        AddHandler a.SpeakFinished, Sub(t) finished.Add(t)
        Host(a)
        Return a
    End Function

    Private Shared Function TheBalloon() As Form
        ' Finds the balloon form by its type name, or returns Nothing when none has been created.
        Return Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "Balloon")
    End Function

    Private Shared Function BalloonText() As String
        ' Walks down through the first child twice to the balloon's only label, so it depends on
        ' the balloon's controls keeping that nesting.
        Return TheBalloon().Controls(0).Controls(0).Controls.OfType(Of FrontierLabelControl)().Single().Text
    End Function

    <Fact>
    Public Sub Speak_ShowsTheWordsInABalloonAboveTheControl_ThenHidesWithSpeakFinished()
        Run(Sub()
                Dim finished As New List(Of Integer)
                Dim a = Speaker(finished)
                Dim clock = Diagnostics.Stopwatch.StartNew()
                ' Speak returns a token at once and queues the request, and the next request's
                ' token is one higher.
                Dim token = a.Speak("One two three four", 800)
                Assert.Equal(token + 1, a.Speak("Next", 250))
                Application.DoEvents()
                Dim b = TheBalloon()
                Assert.True(b.Visible)
                ' The balloon's bottom edge must be at or above the control's top edge on screen.
                Assert.True(b.Bottom <= a.PointToScreen(Point.Empty).Y)
                ' Words appear one at a time, starting with the first, and the full text must show
                ' within 600 ms.
                Assert.Equal("One", BalloonText())
                Assert.True(WaitUntil(Function() BalloonText() = "One two three four", 600))
                Assert.True(WaitUntil(Function() finished.Count > 0))
                ' The 800 ms request may end no sooner than 750 ms and reports only its own token
                ' first. The queued request follows, and the balloon hides after the last one.
                Assert.InRange(clock.ElapsedMilliseconds, 750, 2000)
                Assert.Equal(New Integer() {token}, finished.ToArray())
                Assert.True(WaitUntil(Function() finished.Count = 2))
                Assert.Equal(New Integer() {token, token + 1}, finished.ToArray())
                Assert.False(b.Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub StopSpeaking_EndsTheRequestOnShow_AndDropsTheQueue()
        Run(Sub()
                Dim finished As New List(Of Integer)
                Dim a = Speaker(finished)
                Dim first = a.Speak("First", 3000)
                a.Speak("Second", 3000)
                Application.DoEvents()
                ' StopSpeaking raises SpeakFinished at once for the showing request only, hides
                ' the balloon and drops Second. Second never reports, even after 400 ms of
                ' pumping.
                a.StopSpeaking()
                Assert.Equal(New Integer() {first}, finished.ToArray())
                Assert.False(TheBalloon().Visible)
                Pump(400)
                Assert.Equal(1, finished.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub SpeakWithAMissingWav_Throws_AndQueuesNothing()
        Run(Sub()
                Dim finished As New List(Of Integer)
                Dim a = Speaker(finished)
                ' Speak throws before anything is queued, so no balloon form exists and no request
                ' finishes.
                Assert.Throws(Of IO.FileNotFoundException)(Function() a.Speak("Hi", "/nonexistent/hello.wav"))
                Pump(300)
                Assert.Null(TheBalloon())
                Assert.Empty(finished)
            End Sub)
    End Sub

    <Fact>
    Public Sub AWavLongerThanTheText_KeepsTheBalloonForItsLength_AndPlaysIt()
        Run(Sub()
                Dim finished As New List(Of Integer)
                Dim a = Speaker(finished)
                Dim path = IO.Path.GetTempFileName()
                ' ActFile.Wav(4400) builds a 4400 ms WAV, which the console line confirms. The
                ' balloon then lasts for the sound's length instead of the short text's, so the
                ' request ends between 4500 and 6000 ms.
                IO.File.WriteAllBytes(path, ActFile.Wav(4400))
                Dim clock = Diagnostics.Stopwatch.StartNew()
                Dim mixer = ConsoleOf(Sub() a.Speak("Hi", path))
                Assert.Contains("bytes, 4400 ms", mixer)
                Assert.True(WaitUntil(Function() finished.Count > 0, 8000))
                Assert.InRange(clock.ElapsedMilliseconds, 4500, 6000)
            End Sub)
    End Sub

    <Fact>
    Public Sub WithOptionalSAPI4_AndNoEngineUnderMono_TheBalloonAloneSpeaks()
        Run(Sub()
                Dim finished As New List(Of Integer)
                Dim a = Speaker(finished)
                ' With no SAPI4 engine available, the request still shows its balloon and ends on
                ' its duration alone.
                a.OptionalSAPI4 = True
                Dim token = a.Speak("Nobody reads this aloud", 300)
                Assert.True(TheBalloon().Visible)
                Assert.True(WaitUntil(Function() finished.Contains(token)))
                Assert.False(TheBalloon().Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub HidingTheControl_EndsTheBalloonEarly()
        Run(Sub()
                Dim finished As New List(Of Integer)
                Dim a = Speaker(finished)
                Dim token = a.Speak("Still talking", 5000)
                Pump(100)
                ' Hiding the control must end the 5000 ms request within 500 ms, reporting its own
                ' token.
                a.Visible = False
                Assert.True(WaitUntil(Function() finished.Count > 0, 500))
                Assert.Equal(token, finished(0))
                Assert.False(TheBalloon().Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub SpeakBlocking_ReturnsWhenItsRequestEnds_OrAfterItsTimeout()
        Run(Sub()
                Dim finished As New List(Of Integer)
                Dim a = Speaker(finished)
                Dim returned As Boolean = False
                Dim worker As New Thread(Sub()
                                             ' SpeakBlocking runs on a worker thread so the UI
                                             ' thread can keep pumping and let the request finish.
                                             a.SpeakBlocking("Wait for me", 300)
                                             returned = True
                                         End Sub)
                worker.Start()
                Assert.True(WaitUntil(Function() returned))
                Assert.Equal(1, finished.Count)

                returned = False
                worker = New Thread(Sub()
                                        ' The 200 ms timeout returns long before the 5000 ms
                                        ' request ends, so finished still holds one token.
                                        a.SpeakBlocking("Long one", 5000, timeoutMs:=200)
                                        returned = True
                                    End Sub)
                worker.Start()
                Assert.True(WaitUntil(Function() returned, 1500))
                Assert.Equal(1, finished.Count)

                ' On the UI thread itself the wait lets the hide timer end the request.
                a.StopSpeaking()
                ' Clear comes after StopSpeaking because stopping reports the long request as
                ' finished too. Only the UI-thread call below should be counted.
                finished.Clear()
                a.SpeakBlocking("From the UI thread", 300, timeoutMs:=4000)
                Assert.Equal(1, finished.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub TwoOverlappingSpeakBlockingCalls_BothReturn()
        Run(Sub()
                Dim finished As New List(Of Integer)
                Dim a = Speaker(finished)
                Dim returned As Integer = 0
                For Each text As String In New String() {"First", "Second"}
                    Dim worker As New Thread(Sub()
                                                 ' Both blocking calls run on separate background
                                                 ' threads, so a call that never returned could not
                                                 ' keep the test process alive.
                                                 a.SpeakBlocking(text, 400)
                                                 Interlocked.Increment(returned)
                                             End Sub) With {.IsBackground = True}
                    worker.Start()
                Next
                Assert.True(WaitUntil(Function() returned = 2, 4000))
            End Sub)
    End Sub

    <Fact>
    Public Sub ClosingTheBalloonWhileItShows_StillEndsTheRequest_AndTheQueueGoesOn()
        Run(Sub()
                Dim finished As New List(Of Integer)
                Dim a = Speaker(finished)
                Dim first = a.Speak("First", 800)
                Dim second = a.Speak("Second", 300)
                Application.DoEvents()
                ' Closing the balloon form by hand must still end First, and Second must still
                ' play afterwards, in that order.
                TheBalloon().Close()
                Assert.True(WaitUntil(Function() finished.Count = 2))
                Assert.Equal(New Integer() {first, second}, finished.ToArray())
            End Sub)
    End Sub
End Class
