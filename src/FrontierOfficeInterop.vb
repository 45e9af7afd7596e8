' Shows text in an Office Assistant speech balloon by driving an installed Office application
' through late-bound COM calls. Speak calls EnsureAssistant, which first reuses the cached
' assistant and then asks the cached application for its Assistant. After that it tries Word,
' Excel and PowerPoint in order through TryCreateHost, which stores the application, assistant and
' host name in shared fields on success. These fields last for the whole process until Shutdown
' quits the application and clears them, after which the next Speak starts a new host.
Imports System.Threading
Imports System.Windows.Forms

Public NotInheritable Class FrontierOfficeInterop

    Private Shared _officeApp As Object = Nothing
    Private Shared _assistant As Object = Nothing
    Private Shared _hostName As String = ""

    Private Sub New()
    End Sub

    Public Shared Sub Speak(ByVal text As String)
        Speak(text, "Frontier Office Interop")
    End Sub

    ''' <summary>
    ''' Any failure, including finding no host, is caught here and shown in a message box instead of
    ''' reaching the caller.
    ''' </summary>
    Public Shared Sub Speak(ByVal text As String, ByVal heading As String)
        Try
            EnsureAssistant()

            If _assistant Is Nothing Then
                Throw New Exception("Office Assistant could not be loaded from Word, Excel, or PowerPoint.")
            End If

            _assistant.Visible = True

            ' The animation and button settings are best-effort, so a host that rejects them still
            ' shows the balloon.
            Try
                _assistant.Animation = 4
            Catch
            End Try

            Dim balloon As Object = _assistant.NewBalloon()
            balloon.Heading = heading
            balloon.Text = text

            Try
                balloon.Button = -1
            Catch
            End Try

            balloon.Show()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "FrontierOfficeInterop.Speak Failed")
        End Try
    End Sub

    Private Shared Sub EnsureAssistant()
        If _assistant IsNot Nothing Then
            Return
        End If

        ' A host kept from an earlier call is asked again before any new application is started.
        If _officeApp IsNot Nothing Then
            Try
                _assistant = _officeApp.Assistant

                If _assistant IsNot Nothing Then
                    _assistant.Visible = True
                    Return
                End If
            Catch
            End Try
        End If

        If TryCreateHost("Word.Application", "Word") Then Return
        If TryCreateHost("Excel.Application", "Excel") Then Return
        If TryCreateHost("PowerPoint.Application", "PowerPoint") Then Return

        ' Reached only when all three hosts fail; Speak catches this and reports it.
        Throw New Exception("Could not create a supported Office 97 host application.")
    End Sub

    Private Shared Function TryCreateHost(ByVal progId As String, ByVal friendlyName As String) As Boolean
        Try
            ' Starts the application by ProgID. Any failure here, such as the program not being
            ' installed, makes the function return False.
            Dim app As Object = CreateObject(progId)

            Try
                app.Visible = True
            Catch
            End Try

            Try
                app.Activate()
            Catch
            End Try

            ' Pumps messages, waits 300 ms and pumps again before asking the new application for
            ' its Assistant.
            Application.DoEvents()

            Thread.Sleep(300)

            Application.DoEvents()

            Dim candidateAssistant As Object = Nothing

            Try
                candidateAssistant = app.Assistant
            Catch
                candidateAssistant = Nothing
            End Try

            If candidateAssistant Is Nothing Then
                Try
                    ' Quits the application just started so that a host without an assistant is
                    ' not left running.
                    app.Quit()
                Catch
                End Try

                Return False
            End If

            _officeApp = app
            _assistant = candidateAssistant
            _hostName = friendlyName

            Try
                _assistant.Visible = True
            Catch
            End Try

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Empty until a host is created, then Word, Excel or PowerPoint; Shutdown resets it.
    ''' </summary>
    Public Shared ReadOnly Property HostName() As String
        Get
            Return _hostName
        End Get
    End Property

    ''' <summary>
    ''' Errors from Quit are ignored, and the cached fields are cleared either way.
    ''' </summary>
    Public Shared Sub Shutdown()
        Try
            If _officeApp IsNot Nothing Then
                _officeApp.Quit()
            End If
        Catch
        End Try

        _assistant = Nothing
        _officeApp = Nothing
        _hostName = ""
    End Sub

End Class
