Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.Design

<ToolboxBitmap(GetType(FrontierActorControl), "ActorControlIcon.bmp")>
<DefaultProperty("SourceFile")>
<DefaultEvent("Click")>
<ToolboxItem(True)>
Partial Public Class FrontierActorControl
    Inherits UserControl

    ''' <summary>
    ''' Raised once per token: by HideBalloon when a final page ends, or by StopSpeakingInternal
    ''' when a speak is cut short. A zero token is never passed.
    ''' </summary>
    Public Event SpeakFinished(token As Integer)

    Private Shared ReadOnly _rng As New Random()
    ''' <summary>
    ''' Only after one of these actions finishes, with a hide pending, does Engine_ActionFinished
    ''' set Visible = False.
    ''' </summary>
    Private Shared ReadOnly _hideActionIds As HashSet(Of Integer) = ActEngine.HideActionIds
    ''' <summary>
    ''' When one of these actions starts, Engine_ActionStarted makes the control visible again.
    ''' </summary>
    Private Shared ReadOnly _showActionIds As HashSet(Of Integer) = ActEngine.ShowActionIds

    Public Sub StopSpeaking()
        ' Stop any currently playing sound(s) tied to this control/handle.
        FrontierSoundHub.StopAll()
        If _sapi4 IsNot Nothing Then _sapi4.StopAll()

        StopSpeakingInternal(clearQueue:=True)
    End Sub

    ''' <summary>
    ''' With clearQueue False the queue is kept, but nothing here restarts it; the next Speak call
    ''' or HideBalloon picks it up.
    ''' </summary>
    Private Sub StopSpeakingInternal(clearQueue As Boolean)
        ' Cancel any pending auto-hide / tracking work first.
        _balloonHideTimer.Stop()
        _balloonTrackTimer.Stop()

        ' Drop anything queued so we don't immediately restart speech.
        If clearQueue Then
            SyncLock _speakQueue
                _speakQueue.Clear()
            End SyncLock
        End If

        ' Hide / close the balloon immediately.
        If _balloon IsNot Nothing AndAlso Not _balloon.IsDisposed Then
            If _balloon.Visible Then
                _balloon.SignalHidden()
                _balloon.Hide()
            Else
                _balloon.SignalHidden()
            End If
        End If

        ' Clear "speaking" state without processing the queue.
        _isSpeaking = False

        ' If a blocking SpeakBlocking() is waiting for the current token, release it.
        SyncLock _pendingWaitEvents
            ' Set without checking the token, so a SpeakBlocking caller whose request was just
            ' dropped from the queue is released too.
            For Each mre As Threading.ManualResetEvent In _pendingWaitEvents.Values
                mre.Set()
            Next
        End SyncLock

        ' If we abort a speak mid-flight, ensure the SpeakFinished event behavior
        ' still happens for the CURRENT speak token, and DO NOT advance the queue.
        If _currentSpeakToken <> 0 Then
            ' Raised even when the current request is not a final page, unlike HideBalloon, and
            ' the queue is not advanced.
            RaiseEvent SpeakFinished(_currentSpeakToken)
            _currentSpeakToken = 0
            _currentSpeakIsFinalPage = False
        End If
    End Sub

    ' --------- Force UserControl (parent) transparent background -----------
    ' When TransparentBackground = True, we want the UserControl's own BackColor
    ' to always be Transparent; otherwise it draws a solid background rectangle.

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), EditorBrowsable(EditorBrowsableState.Never)>
    Public Overrides Property BackColor As Color
        Get
            ' The getter always reports Transparent, so callers and the designer never see a solid
            ' colour.
            Return Color.Transparent
        End Get
        Set(value As Color)
            ' Do nothing, keep it locked to Transparent so we don't draw a solid rectangle because we handle these.
            ' If the base control somehow leaves it non-transparent, ensure
            ' it stays transparent without calling the overrideable handler:
            If MyBase.BackColor <> Color.Transparent Then
                ' Writes go to MyBase only, so this setter is not re-entered.
                MyBase.BackColor = Color.Transparent
            End If
        End Set
    End Property

    Protected Overrides Sub OnBackColorChanged(e As EventArgs)
        ' If something tries to change BackColor to a solid color *after*
        ' we forced it to transparent, clamp it back without re-calling
        ' the base handler (which would loop / re-trigger this event).
        If MyBase.BackColor <> Color.Transparent Then
            ' This assignment raises BackColorChanged once more; that second pass sees Transparent
            ' and reaches the base handler.
            MyBase.BackColor = Color.Transparent
        Else
            MyBase.OnBackColorChanged(e)
        End If
    End Sub
    ' ----------------------------------------------------------------------------

    Public Sub New()
        InitializeComponent()
        ' SupportsTransparentBackColor must be set before BackColor can be Transparent; WinForms
        ' rejects that value otherwise.
        SetStyle(ControlStyles.UserPaint Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.SupportsTransparentBackColor, True)
        'Keep for now as deleting this seems to break the control
        UpdateStyles()

        ' The designer keeps its serialized size; only runtime instances start at 192x144.
        If Not IsInDesigner() Then
            Me.Size = New Size(192, 144)
        End If

        If _transparentBackground Then BackColor = Color.Transparent
        ' Attach must run first, because PropertySheet.Visible does nothing while no owner is
        ' attached.
        _propertySheet.Attach(Me)
        ' Hooks mouse and click handlers on this control and on pb, so clicks and drags on the
        ' picture box reach this control.
        HookDragForwarding()

        ' Adds the balloon Tick handlers; it runs once here, and a second call would double them.
        InitBalloonSupport()
    End Sub

    ' ---- Stored (serializable) config ----
    Private _engine As ActEngine
    Private _sourceFile As String = ""
    Private _autoStart As Boolean = True
    Private _autoIdle As Boolean = True
    Private _transparentBackground As Boolean = True
    Private _dragEnabled As Boolean = True
    Private _dragMode As ActorDragMode = ActorDragMode.ContainedInParent

    ' ---- Dragging state ----
    Private _dragging As Boolean = False
    Private _dragStartScreen As Point
    Private _dragOriginControl As Point
    Private _dragOriginForm As Point

    ' ---- Balloon / "speech" support -----------------------------------------
    ' Single shared Balloon instance owned by this control.

    Private _designPreviewBmp As Bitmap = Nothing
    Private _designPreviewKey As String = ""
    Private _designPreviewValid As Boolean = False
    Private _balloon As Balloon = Nothing

    ' Timer to auto-hide the balloon after the requested duration.
    Private ReadOnly _balloonHideTimer As New Timer()

    ' Timer to keep the balloon positioned over the control.
    Private ReadOnly _balloonTrackTimer As New Timer()

    ' --------- REQUEST QUEUE ----------

    Private NotInheritable Class SpeakRequest
        Public ReadOnly Text As String
        Public ReadOnly DurationMs As Integer
        Public ReadOnly Token As Integer
        Public ReadOnly IsFinalPage As Boolean
        Public ReadOnly WavBytes As Byte()
        Public ReadOnly WavPath As String
        Public Sub New(text As String, durationMs As Integer, token As Integer, isFinalPage As Boolean, Optional wavBytes() As Byte = Nothing, Optional wavPath As String = "")
            If text Is Nothing Then text = ""
            Me.Text = text
            Me.DurationMs = durationMs
            Me.Token = token
            Me.IsFinalPage = isFinalPage
            Me.WavBytes = wavBytes
            Me.WavPath = If(wavPath, "")
        End Sub
    End Class

    Private ReadOnly _speakQueue As New Queue(Of SpeakRequest)()
    Private _isSpeaking As Boolean = False

    Private _currentSpeakToken As Integer = 0
    Private _currentSpeakIsFinalPage As Boolean = False
    ''' <summary>
    ''' Tokens start at 1, so 0 can mean no current speak and also the designer return value.
    ''' </summary>
    Private _nextSpeakToken As Integer = 1

    ''' <summary>
    ''' One event per token that a SpeakBlocking call waits for, so overlapping calls each get theirs.
    ''' </summary>
    Private ReadOnly _pendingWaitEvents As New Dictionary(Of Integer, Threading.ManualResetEvent)()

    ' ---------- Optional transparency color-key on top of engine ----------
    Private _transparencyColor As Color = Color.Empty   ' Empty = disabled
    Private _transparencyTolerance As Byte = 0          ' 0 = exact match

    ' ---- Show/Hide behavior ----
    Private _hideControlWhenHidden As Boolean = True
    ''' <summary>
    ''' Set by HideActor and cleared when a show action starts or the hide completes.
    ''' </summary>
    Private _pendingWinFormsHide As Boolean = False

    Public Event PoseChanged(poseId As Integer)
    Public Event ActionStarted(actionId As Integer)
    Public Event ActionFinished(actionId As Integer)

    Public Event ActorLoaded()
    Public Event ActorLoadFailed(message As String)
    Private Const DragThresholdPx As Integer = 4
    Private _pendingDrag As Boolean = False


    ' ===== VB6-style property sheet proxy =====
    Private ReadOnly _propertySheet As New PropertySheetProxy
    Private _optionalSapi4 As Boolean = False

    Public Property OptionalSAPI4 As Boolean
        Get
            Return _optionalSapi4
        End Get
        Set(value As Boolean)
            _optionalSapi4 = value
        End Set
    End Property

    Public Property Sapi4DefaultModeGuid As String = ""

    Private ReadOnly _sapi4ModeByCharacter As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Created at the first request that OptionalSAPI4 hands it.</summary>
    Private _sapi4 As Sapi4Host = Nothing
    ''' <summary>The token whose speech still runs; its balloon waits for Sapi4_SpeechEnded.</summary>
    Private _sapi4SpeakingToken As Integer = 0

    ' ---- Scale support ----
    Private _scalePercent As Integer = 100
    ''' <summary>
    ''' Stays Empty until the loaded character reports a positive pixel size; until then scaling
    ''' only repaints.
    ''' </summary>
    Private _nativeCharSize As Size = Size.Empty
    ''' <summary>
    ''' Guards against re-entering ApplyScaleFromNative while Size and the host ClientSize are being
    ''' set.
    ''' </summary>
    Private _applyingScale As Boolean = False

    Private Const SCALE_MIN As Integer = 10
    Private Const SCALE_MAX As Integer = 400

    Public NotInheritable Class PropertySheetProxy

        Friend Property AboutFormRef As About = Nothing

        Private _owner As FrontierActorControl

        Public Sub New()
        End Sub

        Friend Sub Attach(owner As FrontierActorControl)
            _owner = owner
        End Sub

        ' VB6-style visibility on the ActiveX control object
        Public Property Visible As Boolean
            Get
                ' Reflects the About form only; reads False once that form is hidden or disposed.
                Return AboutFormRef IsNot Nothing AndAlso
                       Not AboutFormRef.IsDisposed AndAlso
                       AboutFormRef.Visible
            End Get
            Set(value As Boolean)
                ' Ignored until Attach has been called.
                If _owner Is Nothing Then Exit Property
                If value Then
                    _owner.ShowPropertySheet()
                Else
                    _owner.HidePropertySheet()
                End If
            End Set
        End Property

        Friend Sub EnsureFormCreated()
            If AboutFormRef Is Nothing OrElse AboutFormRef.IsDisposed Then
                AboutFormRef = New About()

                ' VB6 "property sheet" close button is X => hide, not dispose
                AddHandler AboutFormRef.FormClosing,
                    Sub(s, e)
                        ' Only user closes are cancelled. Other close reasons, such as owner or
                        ' application shutdown, still close the form.
                        If e.CloseReason = CloseReason.UserClosing Then
                            e.Cancel = True
                            AboutFormRef.Hide()
                        End If
                    End Sub
            End If
        End Sub
    End Class

    Private Sub ApplyPropertySheetWindowStyle(f As Form)
        If f Is Nothing OrElse f.IsDisposed Then Exit Sub

        ' Non-resizable dialog
        f.FormBorderStyle = FormBorderStyle.FixedDialog

        ' No min/max buttons
        f.MaximizeBox = False
        f.MinimizeBox = False

        ' Keep it out of the taskbar like a property sheet
        f.ShowInTaskbar = False
    End Sub

    Friend Sub ShowPropertySheet()
        ' There is no sheet in the designer. The method may be called from any thread and re-posts
        ' itself to the UI thread.
        If IsInDesignMode() Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf ShowPropertySheet))
            Exit Sub
        End If

        _propertySheet.EnsureFormCreated()

        Dim f As Form = _propertySheet.AboutFormRef
        If f Is Nothing OrElse f.IsDisposed Then Exit Sub

        ' VB6 property sheets were dialogs
        ApplyPropertySheetWindowStyle(f)

        ' Make sure it is owned by the *current* form so it stays on top
        ' and closes with the app/owner (instead of hiding behind other windows)
        Dim owner = FindForm()
        If f.Visible Then
            f.Activate()
            f.BringToFront()
        Else
            ' If the control is not yet on a form, the sheet is shown without an owner.
            If owner IsNot Nothing Then
                f.Show(owner)
            Else
                f.Show()
            End If
        End If
    End Sub

    Friend Sub HidePropertySheet()
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf HidePropertySheet))
            Exit Sub
        End If

        Dim f As Form = _propertySheet.AboutFormRef
        If f Is Nothing OrElse f.IsDisposed Then Exit Sub

        f.Hide()
    End Sub

    Friend Sub DisposePropertySheet()
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf DisposePropertySheet))
            Exit Sub
        End If

        Dim f As Form = _propertySheet.AboutFormRef
        If f IsNot Nothing AndAlso Not f.IsDisposed Then
            Try
                f.Close()
            Catch
            End Try

            ' If your About hides on close, dispose properly on actor Dispose.
            Try
                f.Dispose()
            Catch
            End Try
        End If
    End Sub

    Public ReadOnly Property PropertySheet As PropertySheetProxy
        Get
            Return _propertySheet
        End Get
    End Property

    <Category("Appearance")>
    <DefaultValue(100)>
    <Description("Scale in percent. 100 = native size. Resizes the control; in FreeRoamForm also resizes the host form.")>
    Public Property ScalePercent As Integer
        Get
            Return _scalePercent
        End Get
        Set(value As Integer)
            If value < SCALE_MIN Then value = SCALE_MIN
            If value > SCALE_MAX Then value = SCALE_MAX
            ' Clamping happens before the equality test, so 5 and 10 both become 10, and setting
            ' the second one does nothing.
            If _scalePercent = value Then Exit Property
            _scalePercent = value
            ApplyScaleFromNative()
        End Set
    End Property

    ' ---- Core properties ----

    Private Sub CaptureNativeSizeIfPossible()
        Dim w As Integer, h As Integer
        ' With no engine, PixelWidth and PixelHeight are 0, so the native size stays Empty.
        Integer.TryParse(CStr(PixelWidth), w)
        Integer.TryParse(CStr(PixelHeight), h)
        If w > 0 AndAlso h > 0 Then
            _nativeCharSize = New Size(w, h)
        End If

    End Sub

    Private Sub ApplyScaleFromNative()

        If _applyingScale Then Exit Sub

        If _nativeCharSize.IsEmpty Then
            CaptureNativeSizeIfPossible()
            If _nativeCharSize.IsEmpty Then
                Invalidate()
                Exit Sub
            End If
        End If

        Try
            _applyingScale = True

            ' Example: native 120x90 at 150% gives 180x135. CInt rounds halves to the nearest even
            ' number.
            Dim w = CInt(_nativeCharSize.Width * (_scalePercent / 100.0))
            Dim h = CInt(_nativeCharSize.Height * (_scalePercent / 100.0))
            ' A very small character at 10% could round to 0; this keeps a 1x1 minimum.
            If w < 1 Then w = 1
            If h < 1 Then h = 1

            ' Scale the control (this resizes the character)
            Size = New Size(w, h)

            ' If freeroam, also resize the host form.
            If _dragMode = ActorDragMode.FreeRoamForm Then
                Dim f = FindForm()
                If f IsNot Nothing Then
                    ' The host client area follows the control, so a free-roaming character has no
                    ' margin around it.
                    f.ClientSize = Size
                    ' Moves the control only when it sits directly on the form; inside a panel its
                    ' location is left alone.
                    If ReferenceEquals(Parent, f) Then
                        Location = New Point(0, 0)
                    End If
                End If
            End If

            Invalidate()

        Finally
            _applyingScale = False
        End Try

    End Sub

    Public Sub SetScale(percent As Integer)
        ScalePercent = percent
    End Sub

    ' --- Correct design-mode detection for ActiveX-style control objects ---
    Friend Function IsInDesignMode() As Boolean
        ' Most reliable signal in Visual Studio UserControls
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then
            Return True
        End If

        ' Defensive fallback: walk up the hierarchy and check Site.DesignMode
        ' (helps when things are nested in other designables)
        Dim c As Control = Me
        ' Walks the parents because a control nested in another designable control may have no
        ' Site of its own.
        While c IsNot Nothing
            If c.Site IsNot Nothing AndAlso c.Site.DesignMode Then Return True
            c = c.Parent
        End While

        Return False
    End Function

    Public Sub RestPose(Optional stopPlayback As Boolean = True)
        If _engine Is Nothing Then Exit Sub

        ' Engine errors are swallowed; the control still repaints.
        Try
            ' Engine method name is RestPose( ) on ActEngine
            _engine.RestPose(stopPlayback)
        Catch

        End Try

        Invalidate()
    End Sub
    Private Sub pb_Click(sender As Object, e As EventArgs) Handles pb.Click

    End Sub

End Class
