Imports System
Imports System.Runtime.InteropServices

Imports FCCWAVMIX

''' <summary>
''' Owns one shared  DSound for the whole process.
''' Any layer can ask it to play a WAV.
''' Higher layers do not need to know about the A/V layer
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class FrontierSoundHub

    'Shared singleton instance
    'One engine per process
    Private Shared ReadOnly _sync As New Object()
    ''' <summary>
    ''' The mixer and the ready flag are only read or written under _sync.
    ''' </summary>
    Private Shared _mixer As DsWavMixer = Nothing
    Private Shared _ready As Boolean = False

    Private Sub New()
    End Sub

    Friend Shared Sub Ensure(ownerHwnd As IntPtr)
        ' A zero owner handle is ignored, and the hub stays not ready.
        If ownerHwnd = IntPtr.Zero Then Return

        SyncLock _sync
            If _ready Then
                Return
            End If

            If _mixer Is Nothing Then
                _mixer = New DsWavMixer()
            End If

            ' If Init throws, _ready stays False and the next call retries with the same mixer.
            _mixer.Init(ownerHwnd)
            _ready = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Silently does nothing when never initialised, and swallows errors.
    ''' </summary>
    Friend Shared Sub StopAll()
        Try
            SyncLock _sync
                If Not _ready OrElse _mixer Is Nothing Then
                    Return
                End If

                _mixer.StopAll()
                _mixer.CleanupFinished()
            End SyncLock
        Catch
        End Try
    End Sub

    Friend Shared Function TryPlay(ByVal ownerHwnd As IntPtr, ByVal wavBytes() As Byte, Optional ByVal volumePercent As Integer = 100, Optional ByVal panPercent As Integer = 0, Optional ByVal looped As Boolean = False) As Boolean
        ' Empty or missing data returns False without touching the mixer.
        If wavBytes Is Nothing OrElse wavBytes.Length = 0 Then Return False

        Try
            Ensure(ownerHwnd)

            SyncLock _sync
                If Not _ready OrElse _mixer Is Nothing Then
                    Return False
                End If

                _mixer.PlayWavBytes(wavBytes, volumePercent, panPercent, looped)
                ' Finished buffers are released after every play, so they do not pile up.
                _mixer.CleanupFinished()
                Return True
            End SyncLock
        Catch
            ' Policy here is "best effort". Sound must never take down the app.
            Return False
        End Try
    End Function

End Class
