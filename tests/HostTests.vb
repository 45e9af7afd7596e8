''' <summary>The property sheet, the Office Assistant bridge and the unsupported-actor popup.</summary>
Public Class HostTests

    ''' <summary>
    ''' Returns the single open About form, or Nothing. SingleOrDefault also fails the test if more
    ''' than one About is open, so reopening must not create a second one.
    ''' </summary>
    Private Shared Function OpenAbout() As About
        Return Application.OpenForms.OfType(Of About)().SingleOrDefault()
    End Function

    <Fact>
    Public Sub PropertySheet_OpensAbout_HidesOnAUserClose_AndReopensTheSameOne()
        Run(Sub()
                Dim a As New FrontierActorControl()
                Host(a)
                ' Setting Visible on the property sheet opens the About form, and DoEvents lets it
                ' show before it is looked up.
                a.PropertySheet.Visible = True
                Application.DoEvents()
                Dim sheet = OpenAbout()
                Assert.True(sheet.Visible)
                Assert.True(a.PropertySheet.Visible)

                ' Button1 closes the sheet as a user would. The sheet is hidden rather than
                ' disposed, and PropertySheet.Visible follows that.
                Click(sheet.Controls.Find("Button1", True).Single())
                Assert.False(sheet.Visible)
                Assert.False(a.PropertySheet.Visible)
                a.PropertySheet.Visible = True
                Assert.Same(sheet, OpenAbout())
                Assert.True(sheet.Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub PropertySheet_PreviewsTheCharacterTypedIntoItsTextBox()
        Run(Sub()
                ' Save writes a character file named Previewed and returns its path, which is then
                ' typed into the box.
                Dim path = New ActFile() With {.Name = "Previewed"}.Save()
                Dim a As New FrontierActorControl()
                Host(a)
                a.PropertySheet.Visible = True
                Application.DoEvents()
                Dim sheet = OpenAbout()
                Dim box = sheet.Controls.Find("TextBox1", True).Single()
                Dim preview = DirectCast(sheet.Controls.Find("FACPreview", True).Single(), FrontierActorControl)
                box.Focus()
                DirectCast(box, TextBox).SelectAll()
                For Each ch In path
                    ' Each character goes in as a WM_CHAR message (&H102) through the box's own
                    ' WndProc and replaces the selection, so the sheet reacts just as it would to
                    ' typing.
                    Send(box, &H102, AscW(ch), 1)
                Next
                Assert.Equal(path, box.Text)
                Assert.Equal("Previewed", preview.CharacterName)
                Assert.Equal("Character name: Previewed", sheet.Controls.Find("Label6", True).Single().Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub OfficeInterop_SpeaksThroughTheWordAssistant_UntilShutdown()
        Run(Sub()
                ' Speak writes the assistant's name and the text to the console. HostName then
                ' reports Word until Shutdown resets it.
                Dim said = ConsoleOf(Sub() FrontierOfficeInterop.Speak("It looks like a test", "Clippy"))
                Assert.Contains("Clippy: It looks like a test", said)
                Assert.Equal("Word", FrontierOfficeInterop.HostName)
                FrontierOfficeInterop.Shutdown()
                Assert.Equal("", FrontierOfficeInterop.HostName)
            End Sub)
    End Sub

    <Fact>
    Public Sub ErrorForm_ClosesItself_AndClearsTheWarningFlag()
        Run(Sub()
                ' The shared flag is set first so the test can see the popup clear it. The popup
                ' must close and dispose itself within 8 seconds.
                ShownBlockedActWarning = True
                Dim popup As New ErrorForm()
                popup.Show()
                Assert.True(WaitUntil(Function() popup.IsDisposed, 8000))
                Assert.False(ShownBlockedActWarning)
            End Sub)
    End Sub
End Class
