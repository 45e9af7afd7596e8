<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrontierRgnwndControl
    Inherits System.Windows.Forms.UserControl

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            Me.Region = Nothing

            If _cachedRgn <> IntPtr.Zero Then
                DeleteObject(_cachedRgn)
                _cachedRgn = IntPtr.Zero
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FrontierRgnwndControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "FrontierRgnwndControl"
        Me.Size = New System.Drawing.Size(397, 258)
        Me.ResumeLayout(False)

    End Sub

End Class
