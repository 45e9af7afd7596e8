' Paints the control in two passes. The background pass either has the parent repaint itself into
' this control's area, which fakes transparency, or uses the normal background. The foreground
' pass draws nothing while the engine reports hidden. With no engine, it shows a cached
' design-time preview bitmap or a gray "ACT" placeholder. Otherwise it asks the engine to draw the
' current pose scaled into the client rectangle.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Partial Public Class FrontierActorControl

    Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
        If _transparentBackground AndAlso Parent IsNot Nothing Then
            ' Ask the parent to paint its own background into this control
            Dim state As GraphicsState = pevent.Graphics.Save()
            Try
                ' Shifting by the control's offset puts the parent's coordinates into this
                ' control's space; with Left=50, the parent pixel at x=50 lands at x=0 here. The
                ' Finally restore keeps this shift from leaking into OnPaint.
                pevent.Graphics.TranslateTransform(-Left, -Top)
                Dim args As New PaintEventArgs(pevent.Graphics, Parent.ClientRectangle)
                InvokePaintBackground(Parent, args)
                InvokePaint(Parent, args)
            Finally
                pevent.Graphics.Restore(state)
            End Try
        Else
            MyBase.OnPaintBackground(pevent)
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' Suppress any drawing when the engine explicitly says this pose/action is hidden.
        If _engine IsNot Nothing AndAlso _engine.IsHidden Then Exit Sub
        If _engine Is Nothing Then
            ' No engine: never animate.

            If IsInDesigner() Then
                ' EnsureDesignPreview only does work in the designer and reuses its bitmap while
                ' the file and size key is unchanged; if loading fails, the bitmap stays Nothing
                ' and painting falls through to the placeholder.
                EnsureDesignPreview()
                If _designPreviewBmp IsNot Nothing Then
                    e.Graphics.DrawImageUnscaled(_designPreviewBmp, 0, 0)
                    Exit Sub
                End If
            End If

            ' --- Designer/placeholder --- 'non-runtime
            Using fill As New SolidBrush(Color.FromArgb(60, Color.Gray))
                e.Graphics.FillRectangle(fill, ClientRectangle)
            End Using
            Using pen As New Pen(Color.Gray)
                e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
            End Using
            TextRenderer.DrawText(e.Graphics, "ACT", Font, ClientRectangle, Color.Black,
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            Exit Sub
        End If

        ' --- Normal engine render ---
        Dim pid As Integer = _engine.CurrentPoseId
        ' A negative current pose means none is active yet, so the engine's ImageShow pose is
        ' drawn instead.
        If pid < 0 Then pid = _engine.ImageShow

        _engine.DrawPoseInto(e.Graphics, pid, ClientRectangle)

    End Sub

End Class
