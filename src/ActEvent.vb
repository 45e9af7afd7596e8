''' <summary>
''' Built only through the shared factories below; fields are read-only after construction.
''' </summary>
Public NotInheritable Class ActEvent
    ' Event kinds
    Public Enum Kind
        Pose
        [Sound]
        EndOfAnim
    End Enum

    ' Payload per event
    Public ReadOnly Type As Kind
    Public ReadOnly PoseId As Integer      ' valid when Kind = Pose
    Public ReadOnly DelayMs As Integer     ' valid when Kind = Pose (delay before next event)
    Public ReadOnly SoundId As Integer     ' valid when Kind = Sound

    Private Sub New(k As Kind, newPoseId As Integer, newDelayMs As Integer, newSoundId As Integer)
        Type = k : PoseId = newPoseId : SoundId = newSoundId
        ' Negative delays become zero, so DelayMs is never below 0.
        If newDelayMs < 0 Then newDelayMs = 0
        DelayMs = newDelayMs
    End Sub

    Public Shared Function Pose(poseId As Integer, delayMs As Integer) As ActEvent
        ' Fields that do not apply to this kind hold -1.
        Return New ActEvent(Kind.Pose, poseId, delayMs, -1)
    End Function

    Public Shared Function Sound(soundId As Integer) As ActEvent
        Return New ActEvent(Kind.Sound, -1, 0, soundId)
    End Function

    Public Shared Function EndOfAnim() As ActEvent
        Return New ActEvent(Kind.EndOfAnim, -1, 0, -1)
    End Function
End Class
