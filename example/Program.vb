' A short example host: one form holding a FrontierActorControl that loads the character named on
' the command line (by default Sample.act beside the program) and says its pick-me text.
Module Program
    <STAThread>
    Sub Main(args As String())
        Dim form As New Form() With {.Text = "ZenleLio example", .ClientSize = New Size(320, 240)}
        Dim actor As New FrontierActorControl() With {
            .Location = New Point(120, 140),
            .SourceFile = If(args.Length > 0, args(0), "Sample.act")
        }
        AddHandler actor.ActorLoaded,
            Sub() actor.Speak(If(actor.PickMeText <> "", actor.PickMeText, actor.CharacterName))
        form.Controls.Add(actor)
        Application.Run(form)
    End Sub
End Module
