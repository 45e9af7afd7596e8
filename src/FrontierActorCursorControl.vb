' Swaps mouse cursors across a form. Once placed on a parent, the hidden control loads two cursors
' from the project resources and applies them across the parent's control tree. It also subscribes
' to ControlAdded on every node, so controls added later get the same treatment. ApplyCursorRule
' classifies each control: tool strips track the item under the pointer, text and sizing or busy
' cursors are kept, clickable controls get the clickable cursor and plain surfaces the unclickable
' one. Clickability comes from the control's type, its simple type name, or reflection over its
' registered click and mouse-button handlers. Nothing is loaded or wired in design mode.
Imports System.ComponentModel

<DesignerCategory("Code")>
<ToolboxItem(True)>
<ToolboxBitmap(GetType(FrontierActorCursorControl), "FrontierActorCursorControl.bmp")>
Public Class FrontierActorCursorControl
    Inherits UserControl

    ''' <summary>
    ''' Both cursors stay Nothing in design mode, and ApplyToContainer then changes nothing.
    ''' </summary>
    Private _clickable As Cursor = Nothing
    Private _unclickable As Cursor = Nothing

    ''' <summary>
    ''' When False, only the parent itself is restyled on parenting, and later additions are
    ''' ignored, although every node is still hooked.
    ''' </summary>
    Private _applyToChildren As Boolean = True

    <DefaultValue(True)>
    Public Property ApplyToChildren As Boolean
        Get
            Return _applyToChildren
        End Get
        Set(value As Boolean)
            _applyToChildren = value
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property ClickableCursor As Cursor
        Get
            Return _clickable
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property UnclickableCursor As Cursor
        Get
            Return _unclickable
        End Get
    End Property

    ''' <summary>
    ''' The 1x1, invisible, non-tab-stop control only carries the behaviour; loading throws
    ''' InvalidOperationException if a cursor resource is missing or of an unsupported type.
    ''' </summary>
    Public Sub New()
        Me.Visible = False
        Me.Size = New Size(1, 1)
        Me.TabStop = False

        If IsInDesignMode() Then Return

        _clickable = LoadCursorFromResources("clickable")
        _unclickable = LoadCursorFromResources("unclickable")
    End Sub

    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)

        If IsInDesignMode() Then Return
        If Me.Parent Is Nothing Then Return

        ' Existing controls are styled first; the handlers then cover controls added later at any
        ' depth.
        ApplyToContainer(Me.Parent)
        AddHandlerRecursive(Me.Parent)
    End Sub

    Private Sub AddHandlerRecursive(root As Control)
        ' Removing first keeps one subscription per control when a tree is hooked again.
        RemoveHandler root.ControlAdded, AddressOf OnAnyControlAdded
        AddHandler root.ControlAdded, AddressOf OnAnyControlAdded

        For Each ctl As Control In root.Controls
            AddHandlerRecursive(ctl)
        Next
    End Sub

    ''' <summary>
    ''' Fires for additions at any depth because every node is hooked; the new subtree is both
    ''' restyled and hooked, so its own later additions are caught too.
    ''' </summary>
    Private Sub OnAnyControlAdded(sender As Object, e As ControlEventArgs)
        If Not _applyToChildren Then Return
        If e.Control Is Nothing Then Return

        ApplyToContainer(e.Control)
        AddHandlerRecursive(e.Control)
    End Sub

    Private Sub ApplyToContainer(root As Control)
        If root Is Nothing Then Return
        If _clickable Is Nothing OrElse _unclickable Is Nothing Then Return

        ApplyCursorRule(root)

        If Not _applyToChildren Then Return
        For Each c As Control In root.Controls
            ApplyToContainer(c)
        Next
    End Sub

    ''' <summary>
    ''' Order matters. A ToolStrip is wired before the Enabled check, so even a disabled strip gets
    ''' tracking. An explicit Hand becomes the clickable cursor, while other explicit non-Default
    ''' cursors are kept. Clickability is tested before surface type, so a Panel with a Click
    ''' handler gets the clickable cursor, not the unclickable one.
    ''' </summary>
    Private Sub ApplyCursorRule(c As Control)
        If c Is Nothing Then Return

        Dim ts = TryCast(c, ToolStrip)
        If ts IsNot Nothing Then
            WireToolStrip(ts)
            Return
        End If

        If Not c.Enabled Then Return

        If TypeOf c Is TextBoxBase OrElse TypeOf c Is RichTextBox Then Return

        ' These cursors signal text entry, resizing or a busy state, and replacing them would hide
        ' that meaning.
        If c.Cursor IsNot Nothing AndAlso (
            CursorEquals(c.Cursor, Cursors.IBeam) OrElse
            CursorEquals(c.Cursor, Cursors.SizeAll) OrElse
            CursorEquals(c.Cursor, Cursors.SizeNESW) OrElse
            CursorEquals(c.Cursor, Cursors.SizeNS) OrElse
            CursorEquals(c.Cursor, Cursors.SizeNWSE) OrElse
            CursorEquals(c.Cursor, Cursors.SizeWE) OrElse
            CursorEquals(c.Cursor, Cursors.WaitCursor) OrElse
            CursorEquals(c.Cursor, Cursors.AppStarting)
        ) Then
            Return
        End If

        If HasExplicitCursor(c) Then
            ' A control the classifiers would miss still becomes clickable if it explicitly asked
            ' for Hand.
            If CursorEquals(c.Cursor, Cursors.Hand) Then
                c.Cursor = _clickable
                Return
            End If
            If c.Cursor IsNot Nothing AndAlso Not CursorEquals(c.Cursor, Cursors.Default) Then
                Return
            End If
        End If

        If IsClickableControl(c) Then
            ' Comparing references avoids reassigning a cursor the control already has.
            If c.Cursor IsNot _clickable Then
                c.Cursor = _clickable
            End If
        ElseIf IsUnclickableSurface(c) Then
            If c.Cursor IsNot _unclickable Then
                c.Cursor = _unclickable
            End If
        Else
            ' Laat bestaande cursor ongemoeid
        End If
    End Sub

    Private Shared Function IsClickableControl(c As Control) As Boolean
        If c Is Nothing Then Return False

        If TypeOf c Is ButtonBase Then Return True
        If TypeOf c Is LinkLabel Then Return True

        If IsFrontierClickable(c) Then Return True

        If HasAnyPointerHandlers(c) Then Return True

        Return False
    End Function

    Private Shared Function IsUnclickableSurface(c As Control) As Boolean
        If c Is Nothing Then Return False

        If TypeOf c Is Form Then Return True
        If TypeOf c Is Panel Then Return True
        If TypeOf c Is GroupBox Then Return True
        If TypeOf c Is PictureBox Then Return True

        Return False
    End Function

    Private Shared Function LoadCursorFromResources(key As String) As Cursor
        ' The resource may come back as a Cursor, a byte array or an unmanaged stream; each form
        ' is turned into a Cursor below.
        Dim o = My.Resources.ResourceManager.GetObject(key) ' <-- belangrijk
        If o Is Nothing Then
            Throw New InvalidOperationException("Cursor resource not found: " & key)
        End If

        If TypeOf o Is Cursor Then
            Return DirectCast(o, Cursor)
        End If

        If TypeOf o Is Byte() Then
            Dim bytes = DirectCast(o, Byte())
            Using ms As New System.IO.MemoryStream(bytes)
                Return New Cursor(ms)
            End Using
        End If

        If TypeOf o Is System.IO.UnmanagedMemoryStream Then
            Dim s = DirectCast(o, System.IO.UnmanagedMemoryStream)
            Dim buffer As Byte() = New Byte(CInt(s.Length) - 1) {}
            ' Rewinding lets the bytes be read from the start even if the stream was read before.
            s.Position = 0
            s.Read(buffer, 0, buffer.Length)
            Using ms As New System.IO.MemoryStream(buffer)
                Return New Cursor(ms)
            End Using
        End If

        Throw New InvalidOperationException(
            "Unsupported resource type for '" & key & "': " & o.GetType().FullName)
    End Function

    ''' <summary>
    ''' Reads the non-public Events list that Component keeps; any reflection failure gives False,
    ''' so the control falls through to the surface or unchanged branches.
    ''' </summary>
    Private Shared Function HasAnyPointerHandlers(c As Control) As Boolean
        Try
            Dim p = GetType(Component).GetProperty(
                "Events",
                Reflection.BindingFlags.Instance Or
                Reflection.BindingFlags.NonPublic)
            If p Is Nothing Then Return False

            Dim list = DirectCast(p.GetValue(c, Nothing), System.ComponentModel.EventHandlerList)
            If list Is Nothing Then Return False

            ' A handler on any one of these four events is enough to count as clickable.
            If HasHandler(list, GetType(Control), "EventClick") Then Return True
            If HasHandler(list, GetType(Control), "EventDoubleClick") Then Return True
            If HasHandler(list, GetType(Control), "EventMouseDown") Then Return True
            If HasHandler(list, GetType(Control), "EventMouseUp") Then Return True
            Return False
        Catch
            Return False
        End Try
    End Function

    Private Shared Function IsFrontierClickable(c As Control) As Boolean
        If c Is Nothing Then Return False

        ' Only the simple type name is compared, so the namespace is ignored, and a subclass with
        ' a different name does not match.
        Dim tn = c.GetType().Name
        Select Case tn
            Case "FrontierActorControl",
                 "FrontierCircleButtonControl",
                 "FrontierOfficeButtonControl",
                 "FrontierBigOfficeButtonControl",
                 "FrontierPodiumControl"
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' The event keys are static non-public fields on the given type; the list's indexer yields
    ''' Nothing when no delegate is stored under a key, and a missing field also gives False.
    ''' </summary>
    Private Shared Function HasHandler(list As System.ComponentModel.EventHandlerList, t As Type, keyFieldName As String) As Boolean
        Dim f = t.GetField(
                  keyFieldName,
                  Reflection.BindingFlags.Static Or
                  Reflection.BindingFlags.NonPublic)
        If f Is Nothing Then Return False

        Dim key = f.GetValue(Nothing)
        Dim handler = list(key)
        Return handler IsNot Nothing
    End Function

    ''' <summary>
    ''' Comparing handles lets two distinct Cursor objects for the same system cursor count as
    ''' equal; if reading a handle throws, they are treated as different.
    ''' </summary>
    Private Shared Function CursorEquals(a As Cursor, b As Cursor) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        If ReferenceEquals(a, b) Then Return True
        Try
            Return a.Handle = b.Handle
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removing before adding keeps one subscription per strip when rules are reapplied; the strip
    ''' shows the unclickable cursor until the pointer moves over an item.
    ''' </summary>
    Private Sub WireToolStrip(ts As ToolStrip)
        If ts Is Nothing Then Return

        RemoveHandler ts.MouseMove, AddressOf ToolStrip_MouseMove
        RemoveHandler ts.MouseLeave, AddressOf ToolStrip_MouseLeave

        AddHandler ts.MouseMove, AddressOf ToolStrip_MouseMove
        AddHandler ts.MouseLeave, AddressOf ToolStrip_MouseLeave

        ts.Cursor = _unclickable
    End Sub

    Private Sub ToolStrip_MouseMove(sender As Object, e As MouseEventArgs)
        Dim ts = TryCast(sender, ToolStrip)
        If ts Is Nothing Then Return

        ' GetItemAt returns Nothing over empty strip area, which leaves the unclickable cursor.
        Dim item As ToolStripItem = ts.GetItemAt(e.Location)

        Dim clickable As Boolean = False
        If item IsNot Nothing AndAlso item.Available AndAlso item.Enabled Then
            ' Labels, separators and other item types count as unclickable even when enabled.
            If TypeOf item Is ToolStripButton OrElse TypeOf item Is ToolStripDropDownButton OrElse TypeOf item Is ToolStripSplitButton OrElse TypeOf item Is ToolStripMenuItem Then
                clickable = True
            End If
        End If

        Dim want = If(clickable, _clickable, _unclickable)
        If ts.Cursor IsNot want Then
            ts.Cursor = want
        End If
    End Sub

    ''' <summary>
    ''' Resets the cursor so the strip does not keep the clickable one after the pointer leaves.
    ''' </summary>
    Private Sub ToolStrip_MouseLeave(sender As Object, e As EventArgs)
        Dim ts = TryCast(sender, ToolStrip)
        If ts Is Nothing Then Return
        If ts.Cursor IsNot _unclickable Then
            ts.Cursor = _unclickable
        End If
    End Sub

    ''' <summary>
    ''' Tells a cursor set on the control itself apart from one inherited from its parent, using
    ''' either a private field or ShouldSerializeCursor; any exception counts as not explicit.
    ''' </summary>
    Private Shared Function HasExplicitCursor(c As Control) As Boolean
        Try
            Dim fi = GetType(Control).GetField(
                "cursor",
                Reflection.BindingFlags.Instance Or
                Reflection.BindingFlags.NonPublic)
            If fi Is Nothing Then
                ' Without that field the cursor lives in the property store, which
                ' ShouldSerializeCursor reads.
                Dim mi = GetType(Control).GetMethod(
                    "ShouldSerializeCursor",
                    Reflection.BindingFlags.Instance Or
                    Reflection.BindingFlags.NonPublic)
                Return mi IsNot Nothing AndAlso CBool(mi.Invoke(c, Nothing))
            End If

            Dim value = fi.GetValue(c)
            Return value IsNot Nothing
        Catch
            Return False
        End Try
    End Function

    Private Function IsInDesignMode() As Boolean
        ' In the constructor no site is assigned yet, so DesignMode alone would read False there;
        ' the LicenseManager check covers that case.
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Return True
        Return Me.DesignMode
    End Function

End Class
