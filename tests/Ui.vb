Imports System.Reflection
Imports System.Threading

''' <summary>
''' Test helper: runs each test body on one long-lived UI thread (Mono's WinForms keeps every window
''' on one thread), pumps messages while waiting, and feeds input through the controls' own WndProc.
''' </summary>
Friend Module Ui
    Private ReadOnly _work As New Collections.Concurrent.BlockingCollection(Of Action)()
    Private ReadOnly _thread As Thread = StartThread()

    Private Function StartThread() As Thread
        Dim t As New Thread(Sub()
                                For Each item As Action In _work.GetConsumingEnumerable()
                                    item()
                                Next
                            End Sub)
        t.IsBackground = True
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Return t
    End Function

    ''' <summary>Runs body on the UI thread, closes the forms it left open and rethrows its failure.</summary>
    Public Sub Run(body As Action)
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim()
            _work.Add(Sub()
                          Try
                              body()
                          Catch ex As Exception
                              failure = ex
                          Finally
                              For Each f As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
                                  f.Dispose()
                              Next
                              Application.DoEvents()
                              done.Set()
                          End Try
                      End Sub)
            done.Wait()
        End Using
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>Pumps messages until the condition holds; False when the time runs out first.</summary>
    Public Function WaitUntil(condition As Func(Of Boolean), Optional timeoutMs As Integer = 5000) As Boolean
        Dim clock = Diagnostics.Stopwatch.StartNew()
        While Not condition()
            If clock.ElapsedMilliseconds > timeoutMs Then Return False
            Application.DoEvents()
            Thread.Sleep(2)
        End While
        Return True
    End Function

    Public Sub Pump(ms As Integer)
        WaitUntil(Function() False, ms)
    End Sub

    ''' <summary>A shown host form holding the controls.</summary>
    Public Function Host(ParamArray controls As Control()) As Form
        Dim f As New Form() With {.ClientSize = New Size(400, 300), .StartPosition = FormStartPosition.Manual, .Location = New Point(100, 200)}
        f.Controls.AddRange(controls)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Private ReadOnly _wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)

    Public Sub Send(c As Control, msg As Integer, wParam As Integer, lParam As Integer)
        Dim m As Message = Message.Create(c.Handle, msg, New IntPtr(wParam), New IntPtr(lParam))
        _wndProc.Invoke(c, New Object() {m})
    End Sub

    Public Sub MouseDown(c As Control, x As Integer, y As Integer)
        Send(c, &H201, 1, (y << 16) Or (x And &HFFFF))
    End Sub

    Public Sub MouseUp(c As Control, x As Integer, y As Integer)
        Send(c, &H202, 0, (y << 16) Or (x And &HFFFF))
    End Sub

    Public Sub Click(c As Control)
        MouseDown(c, c.Width \ 2, c.Height \ 2)
        MouseUp(c, c.Width \ 2, c.Height \ 2)
    End Sub

    Public Sub Key(c As Control, k As Keys)
        Send(c, &H100, k, 1)
        Send(c, &H101, k, 1)
    End Sub

    ''' <summary>What the body writes to the console, such as the mixer stand-in's lines.</summary>
    Public Function ConsoleOf(body As Action) As String
        Dim old = Console.Out
        Dim sw As New IO.StringWriter()
        Console.SetOut(sw)
        Try
            body()
        Finally
            Console.SetOut(old)
        End Try
        Return sw.ToString()
    End Function
End Module
