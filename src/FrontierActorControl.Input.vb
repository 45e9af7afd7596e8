Imports System.Windows.Forms

Partial Public Class FrontierActorControl
    ' I've done some testing and found that at least sometimes, if the Control/ActiveControl
    ' has focus (especially video?), the base control's click does not happen.  Event order nor Tab Index
    ' nor Z Order seem to matter. SO...  let's make sure we still fire that click event!

    Private Sub HookDragForwarding()
        ' Also covers pb and any other existing children.
        HookDragForwardingRecursive(Me)
        ' Also catch any controls added later (e.g., after form load)
        AddHandler ControlAdded, AddressOf FrontierActorControl_ControlAdded
    End Sub

    Private Sub FrontierActorControl_ControlAdded(ByVal sender As Object, ByVal e As ControlEventArgs)
        ' Only direct children raise ControlAdded; the recursion covers their existing children.
        HookDragForwardingRecursive(e.Control)
    End Sub

    Private Sub HookDragForwardingRecursive(ByVal root As Control)
        If root Is Nothing Then Exit Sub

        AddHandler root.MouseDown, AddressOf AnySurface_MouseDown
        AddHandler root.MouseMove, AddressOf AnySurface_MouseMove
        AddHandler root.MouseUp, AddressOf AnySurface_MouseUp

        AddHandler root.Click, AddressOf AnySurface_Click
        AddHandler root.DoubleClick, AddressOf AnySurface_DoubleClick

        For Each child As Control In root.Controls
            HookDragForwardingRecursive(child)
        Next
    End Sub

    Private Sub AnySurface_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Prevent infinite recursion if inner control is already this control
        If Object.ReferenceEquals(sender, Me) Then Exit Sub
        OnClick(EventArgs.Empty)
    End Sub

    Private Sub AnySurface_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        If Object.ReferenceEquals(sender, Me) Then Exit Sub
        OnDoubleClick(EventArgs.Empty)
    End Sub

    ' Forwarded mouse down: common drag logic
    Private Sub AnySurface_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Only in runtime
        If IsInDesigner() Then Exit Sub
        If e.Button <> MouseButtons.Left Then Exit Sub

        ' Screen coordinates keep the delta correct while the control or form moves under the
        ' cursor.
        _dragStartScreen = Control.MousePosition

        Dim f As Form = TryCast(Me.TopLevelControl, Form)
        If _dragMode = ActorDragMode.FreeRoamForm AndAlso f IsNot Nothing Then
            _dragOriginForm = f.Location
        Else
            _dragOriginControl = Me.Location
        End If

        ' A press only arms the drag, so a plain click is still a click until the mouse passes the
        ' threshold.
        _pendingDrag = _dragEnabled
        _dragging = False
        ' Do NOT capture here; we will capture only after crossing threshold in MouseMove.
    End Sub

    ' Forwarded mouse move: drag if captured
    Private Sub AnySurface_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If IsInDesigner() Then Exit Sub
        If Not _dragEnabled Then Exit Sub

        ' If we have a pending click and haven't started dragging yet, check threshold
        If _pendingDrag AndAlso Not _dragging Then
            Dim cur As Point = Control.MousePosition
            Dim dx As Integer = cur.X - _dragStartScreen.X
            Dim dy As Integer = cur.Y - _dragStartScreen.Y
            ' Example: a move of 3 px right and 2 px down stays a click; 4 px on either axis
            ' starts a drag.
            If Math.Abs(dx) < DragThresholdPx AndAlso Math.Abs(dy) < DragThresholdPx Then Exit Sub
            _pendingDrag = False
            _dragging = True
            Me.Capture = True
        End If

        If Not _dragging Then Exit Sub

        Dim nowScreen As Point = Control.MousePosition
        Dim dx2 As Integer = nowScreen.X - _dragStartScreen.X
        Dim dy2 As Integer = nowScreen.Y - _dragStartScreen.Y

        Dim f As Form = TryCast(Me.TopLevelControl, Form)
        If _dragMode = ActorDragMode.FreeRoamForm AndAlso f IsNot Nothing Then
            f.Location = New Point(_dragOriginForm.X + dx2, _dragOriginForm.Y + dy2)
        Else
            Dim target As New Point(_dragOriginControl.X + dx2, _dragOriginControl.Y + dy2)
            If Parent IsNot Nothing Then
                ' The clamp keeps the control fully inside the parent; a control larger than its
                ' parent stays pinned at 0,0.
                Dim maxX As Integer = Parent.ClientSize.Width - Me.Width
                Dim maxY As Integer = Parent.ClientSize.Height - Me.Height
                If maxX < 0 Then maxX = 0
                If maxY < 0 Then maxY = 0
                target.X = Math.Max(0, Math.Min(maxX, target.X))
                target.Y = Math.Max(0, Math.Min(maxY, target.Y))
            End If
            Me.Location = target
        End If

    End Sub

    ' Forwarded mouse up: end drag
    Private Sub AnySurface_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Exit Sub

        _pendingDrag = False
        _dragging = False
        If Capture Then Capture = False
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(ByVal e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        ' Safety: if capture is lost, stop dragging.
        If Not Capture Then _dragging = False
    End Sub

End Class
