' Exposes the color-key transparency settings and read-only character metadata taken from the
' loaded engine. Each transparency setter stores the value locally and, if an engine exists,
' pushes it in and clears the engine's render cache, so old frames are not reused. It then marks
' the design preview stale and repaints. With no engine loaded, every metadata getter returns a
' neutral default instead of failing: "", 0, -1 or an empty array.
Imports System.ComponentModel
Imports System.Drawing.Design

Partial Public Class FrontierActorControl

    ' Optional color-key transparency applied to frame renders (in addition to the background transparency)
    <Category("Appearance")>
    <Description("Optional color-key transparency applied to rendered frames (e.g., Magenta). Set to Empty to disable.")>
    Public Property TransparencyColor As Color
        Get
            Return _transparencyColor
        End Get
        Set(value As Color)
            _transparencyColor = value
            ' The engine exists only after a successful load; until then the stored value is what
            ' TryLoadActor copies into a new engine after Load.
            If _engine IsNot Nothing Then
                _engine.TransparencyColor = value
                _engine.InvalidateRenderCache()
            End If
            ' Marking the preview invalid makes the next designer paint rebuild it even though its
            ' cache key ignores transparency settings.
            InvalidateDesignPreview()
            Invalidate()
        End Set
    End Property

    <Category("Appearance")>
    <DefaultValue(CByte(0))>
    <Description("Tolerance for color-key matching (0 = exact match). Useful if WMF rendering dithers slightly.")>
    Public Property TransparencyTolerance As Byte
        Get
            Return _transparencyTolerance
        End Get
        Set(value As Byte)
            _transparencyTolerance = value
            If _engine IsNot Nothing Then
                _engine.TransparencyTolerance = value
                _engine.InvalidateRenderCache()
            End If
            InvalidateDesignPreview()
            Invalidate()
        End Set
    End Property

    ' ========= Public API: Character metadata =========

    <Category("Actor")>
    <Description("Character name parsed from the ACT container header.")>
    <Browsable(True)>
    Public ReadOnly Property CharacterName As String
        Get
            ' ProcessSpeakQueue uses this name to look up a SAPI4 mode, so with no engine the
            ' lookup is made with "".
            If _engine Is Nothing Then Return ""
            Return _engine.CharacterName
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CharacterDescription As String
        Get
            If _engine Is Nothing Then Return ""
            Return _engine.CharacterDescription
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CharacterVersion As String
        Get
            If _engine Is Nothing Then Return ""
            Return _engine.CharacterVersion
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CharacterAnimationCount As Integer
        Get
            If _engine Is Nothing Then Return 0
            Return _engine.CharacterAnimationCount
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PixelWidth As Integer
        Get
            ' A 0 here is treated by CaptureNativeSizeIfPossible as an unknown size, so
            ' ScalePercent cannot resize the control until a character loads.
            If _engine Is Nothing Then Return 0
            Return _engine.PixelWidth
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PixelHeight As Integer
        Get
            If _engine Is Nothing Then Return 0
            Return _engine.PixelHeight
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PickMePhraseId As Integer
        Get
            ' -1 signals no engine, which keeps it apart from real phrase ids.
            If _engine Is Nothing Then Return -1
            Return _engine.PickMePhraseId
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PickMePhrases As String()
        Get
            ' A fresh empty array lets callers loop without a null check; with an engine, its
            ' array is returned directly.
            If _engine Is Nothing Then Return New String() {}
            Return _engine.PickMePhrases
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PickMeText As String
        Get
            If _engine Is Nothing Then Return ""
            Dim arr = _engine.PickMePhrases
            If arr Is Nothing OrElse arr.Length = 0 Then Return ""
            ' Phrases {"Hi","Pick me"} become "Hi | Pick me"; a null or empty list gives "".
            Return String.Join(" | ", arr)
        End Get
    End Property

End Class
