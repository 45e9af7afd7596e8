' Shows an About window with a tab for previewing a file through the FACPreview control, whose
' CharacterName is echoed into a label as the path in TextBox1 changes. When the window handle is
' created, the theme call runs over the form and all nested controls. Load wires tooltips and help
' strings. Closing by the user hides the form rather than disposing it, so the same instance can
' be shown again.
Imports FCCWAVMIX
Public Class About
    Private Declare Unicode Function SetWindowTheme Lib "uxtheme.dll" _
Alias "SetWindowTheme" (ByVal hWnd As IntPtr, _
ByVal pszSubAppName As String, _
ByVal pszSubIdList As String) As Integer
    ''' <summary>
    ''' Walks depth-first through the control tree; reading Handle on each child forces its window
    ''' to exist so SetWindowTheme has a target.
    ''' </summary>
    Private Sub ApplyClassicThemeRecursive(ByVal root As Control)
        Dim result As Integer = SetWindowTheme(root.Handle, "", "")
        For Each c As Control In root.Controls
            ApplyClassicThemeRecursive(c)
        Next
    End Sub

    ' Catch the user's intention to close the form.
    Private Sub PropertySheetForm_FormClosing(ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Determine whether the user is closing the form.
        If e.CloseReason = CloseReason.UserClosing Then
            ' Hide the form instead of closing it.
            e.Cancel = True
            ' Keeps the instance alive; the three buttons call Close, which also arrives here as a
            ' user close and so only hides the form.
            Me.Hide()
        Else
            ' The form is closed for another reason. Allow
            ' the form to close.
        End If

    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' Runs after the base call so the form's handle is valid before the tree is walked.
        ApplyClassicThemeRecursive(Me)
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub About_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any failing line below is skipped and the rest still run.
        On Error Resume Next
        ' Index 1 opens the second tab.
        TabControl1.SelectedIndex = 1
        Dim f As New Font("Microsoft Sans Serif", 10, FontStyle.Bold)
        Me.ToolTip1.SetToolTip(Me.TextBox1, "Please input a .ACT file to preview.")
        Me.ToolTip1.SetToolTip(Me.FACPreview, "A preview of the Frontier Actor character")
        Me.ToolTip1.SetToolTip(Me.Panel1, "A preview of the Frontier Actor character")
        Me.ToolTip1.SetToolTip(Me.Button1, "Closes the About window.")
        Me.ToolTip1.SetToolTip(Me.Button2, "Closes the About window.")


        'Help Provider
        Me.HelpProvider1.SetShowHelp(Me.TextBox1, True)
        Me.HelpProvider1.SetHelpString(Me.TextBox1, "Please input a .ACT file to preview.")
        Me.HelpProvider1.SetShowHelp(Me.FACPreview, True)
        Me.HelpProvider1.SetHelpString(Me.FACPreview, "A preview of the Frontier Actor character")
        Me.HelpProvider1.SetShowHelp(Me.Panel1, True)
        Me.HelpProvider1.SetHelpString(Me.Panel1, "A preview of the Frontier Actor character")
        Me.HelpProvider1.SetShowHelp(Me.Button1, True)
        Me.HelpProvider1.SetHelpString(Me.Button1, "Closes the About window.")
        Me.HelpProvider1.SetShowHelp(Me.Button2, True)
        Me.HelpProvider1.SetHelpString(Me.Button2, "Closes the About window.")

        Application.SetCompatibleTextRenderingDefault(False)
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
    End Sub

    Private Sub TabPage2_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabPage2.Resize
        ' Forces a full repaint after a resize.
        TabPage2.Invalidate()
    End Sub

    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
        Try


            ' A bad path may throw here; the catch leaves Label6 showing its previous name.
            FACPreview.SourceFile = TextBox1.Text
            Label6.Text = "Character name: " & FACPreview.CharacterName
        Catch ex As Exception

        End Try

    End Sub

    Private Sub FACPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub About_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Affects only the Graphics of this paint pass, drawing text without anti-aliasing.
        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixel
    End Sub

    Private Sub TabPage2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabPage2.Click

    End Sub
End Class
