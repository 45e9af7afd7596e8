''' <summary>ActEngine through FrontierActorControl on a shown form, as a host uses it.</summary>
Public Class ActorTests

    ''' <summary>A control that logs its events, loaded from the file by being shown on a form.</summary>
    Private Shared Function LoadActor(path As String, log As List(Of String), Optional autoIdle As Boolean = True) As FrontierActorControl
        ' Handlers are attached before Host, so the log records the load result and all that
        ' follows.
        Dim a As New FrontierActorControl() With {.AutoIdleEnabled = autoIdle, .SourceFile = path}
        AddHandler a.ActorLoaded, Sub() log.Add("loaded")
        AddHandler a.ActorLoadFailed, Sub(m) log.Add("failed")
        AddHandler a.ActionStarted, Sub(id) log.Add("start " & id)
        AddHandler a.PoseChanged, Sub(id) log.Add("pose " & id)
        AddHandler a.ActionFinished, Sub(id) log.Add("finish " & id)
        Host(a)
        Return a
    End Function

    <Fact>
    Public Sub Load_ReadsTheCharactersDetails()
        Run(Sub()
                Dim log As New List(Of String)
                Dim a = LoadActor(New ActFile().Save(), log)
                ' Find returns whichever of loaded or failed came first, so a failed load shows up
                ' by name.
                Assert.Equal("loaded", log.Find(Function(s) s = "loaded" OrElse s = "failed"))
                Assert.Equal("Tester", a.CharacterName)
                Assert.Equal("A test character", a.CharacterDescription)
                Assert.Equal("1.2", a.CharacterVersion)
                Assert.Equal(New Size(40, 30), New Size(a.PixelWidth, a.PixelHeight))
                Assert.Equal(0, a.PickMePhraseId)
                Assert.Equal("Pick me! | Over here", a.PickMeText)
                ' Ids come back in file order, the order ActFile's constructor added them.
                Assert.Equal(New Integer() {1, 32, 31, 5}, a.Engine.GetActions())
                Assert.Equal(4, a.CharacterAnimationCount)
            End Sub)
    End Sub

    <Fact>
    Public Sub PlayAction_RaisesStartPosesAndFinish_AndPlaysItsSound()
        Run(Sub()
                Dim log As New List(Of String)
                Dim a = LoadActor(New ActFile().Save(), log, autoIdle:=False)
                ' Drops load-time entries so the log holds only action 5.
                log.Clear()
                Dim mixer = ConsoleOf(Sub()
                                          a.PlayAction(5)
                                          Assert.True(WaitUntil(Function() log.Contains("finish 5")))
                                      End Sub)
                ' Pose 1 shows, the 20 ms tick plays sound 0 and shows pose 2, the next tick
                ' reaches the end event; the rest pose 0 is expected before finish 5.
                Assert.Equal(New String() {"start 5", "pose 1", "pose 2", "pose 0", "finish 5"}, log.ToArray())
                ' Wav(50) is 444 bytes and its header gives 50 ms.
                Assert.Contains("played " & ActFile.Wav(50).Length & " bytes, 50 ms", mixer)
            End Sub)
    End Sub

    <Fact>
    Public Sub PlayAction_IgnoresUnknownIds_AndBusyEngineWithoutInterrupt()
        Run(Sub()
                Dim log As New List(Of String)
                Dim a = LoadActor(New ActFile().Save(), log, autoIdle:=False)
                log.Clear()
                ' 77 is not an action, so nothing starts; 32, asked without interrupt while 5
                ' plays, is dropped.
                a.PlayAction(77)
                a.PlayAction(5)
                a.Engine.PlayAction(32, False)
                Assert.True(WaitUntil(Function() log.Contains("finish 5")))
                Assert.DoesNotContain("start 77", log)
                Assert.DoesNotContain("start 32", log)
            End Sub)
    End Sub

    <Fact>
    Public Sub Idle_LoopsAndRestartsAfterAnAction_WhenOn()
        Run(Sub()
                Dim log As New List(Of String)
                Dim a = LoadActor(New ActFile().Save(), log)
                ' Two starts show that idle restarts itself after running off its last pose.
                Assert.True(WaitUntil(Function() log.FindAll(Function(s) s = "start 1").Count >= 2))
                log.Clear()
                a.PlayAction(5)
                Assert.True(WaitUntil(Function() log.Contains("start 1")))
                ' The idle restart comes straight after finish 5, from the deferred tick.
                Assert.Equal("finish 5", log(log.IndexOf("start 1") - 1))
                ' The idle cut short by action 5 ends without a finish event.
                Assert.DoesNotContain("finish 1", log.GetRange(0, log.IndexOf("start 5")))
            End Sub)
    End Sub

    <Fact>
    Public Sub Idle_StaysOff_AndTheRestPoseReturns_WhenOff()
        Run(Sub()
                Dim log As New List(Of String)
                ' ImageShow 1 differs from action 5's last pose 2, so the final check shows the
                ' rest pose came back.
                Dim a = LoadActor(New ActFile() With {.ImageShow = 1}.Save(), log, autoIdle:=False)
                a.PlayAction(5)
                Assert.True(WaitUntil(Function() log.Contains("finish 5")))
                ' 150 ms is far beyond the 1 ms idle deferral, so an idle would have started by
                ' now.
                Pump(150)
                Assert.DoesNotContain("start 1", log)
                Assert.Equal(1, a.Engine.CurrentPoseId)
            End Sub)
    End Sub

    <Fact>
    Public Sub HideActor_HidesAfterTheHideAction_AndShowActorBringsItBack()
        Run(Sub()
                Dim log As New List(Of String)
                Dim a = LoadActor(New ActFile().Save(), log)
                a.HideActor()
                ' The control stays visible while the hide action plays and disappears after
                ' finish 31.
                Assert.True(a.Visible)
                Assert.True(WaitUntil(Function() log.Contains("finish 31")))
                Assert.False(a.Visible)
                Assert.True(a.Engine.IsHidden)
                log.Clear()
                Pump(150)
                ' A hidden engine schedules no idle.
                Assert.DoesNotContain("start 1", log)

                a.ShowActor()
                Assert.True(a.Visible)
                ' IsHidden clears as the show action starts, so it is False right after ShowActor.
                Assert.False(a.Engine.IsHidden)
                Assert.True(WaitUntil(Function() log.Contains("start 1")))
                ' The show action 32 comes first; idle follows once it runs off its single pose.
                Assert.Equal("start 32", log(0))
            End Sub)
    End Sub

    <Fact>
    Public Sub ScalePercent_ClampsAndSizesFromThePixelSize()
        Run(Sub()
                Dim a = LoadActor(New ActFile().Save(), New List(Of String))
                ' 5 clamps up to 10; 40 x 30 at 10% is 4 x 3.
                a.ScalePercent = 5
                Assert.Equal(10, a.ScalePercent)
                Assert.Equal(New Size(4, 3), a.Size)
                a.DragMode = FrontierActorControl.ActorDragMode.FreeRoamForm
                a.Location = New Point(30, 30)
                ' 500 clamps to 400, giving 160 x 120; in FreeRoamForm the form's client area
                ' takes that size and the control moves to the origin.
                a.ScalePercent = 500
                Assert.Equal(400, a.ScalePercent)
                Assert.Equal(New Size(160, 120), a.Size)
                Assert.Equal(a.Size, a.FindForm().ClientSize)
                Assert.Equal(Point.Empty, a.Location)
            End Sub)
    End Sub

    <Fact>
    Public Sub ColourKey_ClearsPixelsWithinTheTolerance()
        Run(Sub()
                Dim a = LoadActor(New ActFile().Save(), New List(Of String), autoIdle:=False)
                a.FindForm().BackColor = Color.Yellow
                Dim centre = Function() As Color
                                 Using bmp As New Bitmap(a.Width, a.Height)
                                     a.DrawToBitmap(bmp, New Rectangle(0, 0, a.Width, a.Height))
                                     Return bmp.GetPixel(a.Width \ 2, a.Height \ 2)
                                 End Using
                             End Function
                Assert.Equal(Color.Red.ToArgb(), centre().ToArgb())
                a.TransparencyColor = Color.FromArgb(250, 5, 5)
                ' Each channel of (250,5,5) is 5 away from red, over tolerance 0, so red stays.
                Assert.Equal(Color.Red.ToArgb(), centre().ToArgb())
                a.TransparencyTolerance = 5
                ' Tolerance 5 clears those pixels, letting the form's yellow show through.
                Assert.Equal(Color.Yellow.ToArgb(), centre().ToArgb())
            End Sub)
    End Sub

    <Fact>
    Public Sub AnotherMagic_FailsTheLoad_AndShowsThePopupOnce()
        Run(Sub()
                ' Reset so this test sees a first rejection whatever ran before it.
                ShownBlockedActWarning = False
                Dim path = New ActFile() With {.Magic = New Byte() {AscW("X"c), AscW("P"c), 1, 0}}.Save()
                Dim log As New List(Of String)
                LoadActor(path, log)
                LoadActor(path, log)
                Assert.Equal(New String() {"failed", "failed"}, log.ToArray())
                ' Two rejected loads open a single ErrorForm.
                Assert.Equal(1, Application.OpenForms.OfType(Of ErrorForm)().Count())
                Assert.True(ShownBlockedActWarning)
            End Sub)
    End Sub

    <Fact>
    Public Sub ShortOrMissizedFile_FailsTheLoad()
        Run(Sub()
                Dim good = New ActFile().Bytes()
                Dim log As New List(Of String)
                ' Trimming 3 bytes or adding 1 leaves the size field at offset 14 unequal to the
                ' length, so both fail at that check.
                LoadActor(New ActFile().Save(good.Take(good.Length - 3).ToArray()), log)
                LoadActor(New ActFile().Save(good.Concat(New Byte() {0}).ToArray()), log)
                Assert.Equal(New String() {"failed", "failed"}, log.ToArray())
            End Sub)
    End Sub
End Class
