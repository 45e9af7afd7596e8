' Stand-in for FCCWAVMIX.DsWavMixer, the DirectSound WAV mixer that FrontierSoundHub drives.
' This machine has no sound device: the mixer reads each buffer's RIFF header, keeps the voice
' "playing" until its length has passed, and writes one line per played buffer to the console.
Namespace FCCWAVMIX

    Public Class DsWavMixer

        Private NotInheritable Class Voice
            Public EndsAt As DateTime
            Public Looped As Boolean
        End Class

        Private ReadOnly _voices As New List(Of Voice)()
        Private _owner As IntPtr = IntPtr.Zero

        Public Sub Init(ownerHwnd As IntPtr)
            If ownerHwnd = IntPtr.Zero Then Throw New ArgumentException("An owner window is required.", NameOf(ownerHwnd))
            _owner = ownerHwnd
        End Sub


        Public Sub PlayWavBytes(bytes As Byte(), volumePercent As Integer, panPercent As Integer, looped As Boolean)
            If _owner = IntPtr.Zero Then Throw New InvalidOperationException("Init has not been called.")
            Dim ms As Integer = WaveLengthMs(bytes)
            _voices.Add(New Voice With {.EndsAt = DateTime.UtcNow.AddMilliseconds(ms), .Looped = looped})
            Console.WriteLine("DsWavMixer: played " & bytes.Length & " bytes, " & ms & " ms")
        End Sub

        Public Sub StopAll()
            _voices.Clear()
        End Sub

        Public Sub CleanupFinished()
            Dim now As DateTime = DateTime.UtcNow
            _voices.RemoveAll(Function(v) Not v.Looped AndAlso v.EndsAt <= now)
        End Sub

        ''' <summary>Reads the fmt byte rate and data size; anything that is not RIFF WAVE throws.</summary>
        Private Shared Function WaveLengthMs(bytes As Byte()) As Integer
            If bytes Is Nothing OrElse bytes.Length < 12 OrElse
               Text.Encoding.ASCII.GetString(bytes, 0, 4) <> "RIFF" OrElse
               Text.Encoding.ASCII.GetString(bytes, 8, 4) <> "WAVE" Then
                Throw New ArgumentException("Not a RIFF WAVE buffer.", NameOf(bytes))
            End If
            Dim pos As Integer = 12
            Dim byteRate As Integer = 0
            While pos + 8 <= bytes.Length
                Dim id As String = Text.Encoding.ASCII.GetString(bytes, pos, 4)
                Dim size As Integer = BitConverter.ToInt32(bytes, pos + 4)
                pos += 8
                If id = "fmt " AndAlso size >= 16 Then byteRate = BitConverter.ToInt32(bytes, pos + 8)
                If id = "data" Then
                    If byteRate <= 0 Then Throw New ArgumentException("WAVE data before its format.", NameOf(bytes))
                    Return CInt(CLng(Math.Min(size, bytes.Length - pos)) * 1000 \ byteRate)
                End If
                pos += size + (size And 1)
            End While
            Throw New ArgumentException("WAVE buffer without data.", NameOf(bytes))
        End Function
    End Class

End Namespace
