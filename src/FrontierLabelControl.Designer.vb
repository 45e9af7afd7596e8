Option Strict On
Option Explicit On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrontierLabelControl
    Inherits System.Windows.Forms.UserControl

    Private components As System.ComponentModel.IContainer

    ' Required by the Control Designer
    ' Do not modify the following procedure using the code editor. You can modify this procedure by using the Control Designer.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        SuspendLayout()

        '
        'FrontierLabelControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "FrontierLabelControl"
        Me.Size = New System.Drawing.Size(109, 20)
        ResumeLayout(False)

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        Try
            ' Release the cached GDI font.
            InvalidateFontCache()

            ' Remove parent event handler if it is active. Just to cleanup - it happens anyway.
            Try
                If Parent IsNot Nothing Then RemoveHandler Parent.BackColorChanged, AddressOf Parent_BackColorChanged
            Catch
                ' ignore
            End Try
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
