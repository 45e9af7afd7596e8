Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Test helper: writes a character in the layout ActEngine reads. Poses are flat-colour PNGs,
''' sounds silent 8 kHz WAVs; an action's events are (kind, id, delay) triples.
''' </summary>
Friend Class ActFile
    ''' <summary>
    ''' Defaults are what Load_ReadsTheCharactersDetails expects; tests change single fields before
    ''' Bytes or Save.
    ''' </summary>
    Public Name As String = "Tester"
    Public Description As String = "A test character"
    Public Version As String = "1.2"
    Public Width As Integer = 40
    Public Height As Integer = 30
    Public ImageShow As Integer = 0
    Public PickMeId As Integer = 0
    Public Phrases As New List(Of String) From {"Pick me!", "Over here"}
    ''' <summary>
    ''' One flat-colour PNG each at Width by Height: pose 0 red, 1 lime, 2 blue.
    ''' </summary>
    Public Poses As New List(Of Color) From {Color.Red, Color.Lime, Color.Blue}
    Public SoundMs As New List(Of Integer) From {50}
    Public Actions As New List(Of KeyValuePair(Of Integer, Integer()))
    ''' <summary>
    ''' Tests replace this to write a file Load must reject.
    ''' </summary>
    Public Magic As Byte() = {AscW("L"c), AscW("P"c), 1, 0}

    Public Const PoseEvent As Integer = 0, SoundEvent As Integer = 1, EndEvent As Integer = 2

    ''' <summary>Idle 1, show 32, hide 31 and action 5 (poses 1 and 2 around sound 0).</summary>
    Public Sub New()
        ' Idle has no end event, so it finishes after its last pose and restarts when auto-idle is
        ' on.
        AddAction(1, PoseEvent, 1, 40, PoseEvent, 0, 40)
        AddAction(32, PoseEvent, 0, 20)
        ' ActEngine treats 31 as a hide action and 32 as a show action.
        AddAction(31, PoseEvent, 2, 20, EndEvent, 0, 0)
        AddAction(5, PoseEvent, 1, 20, SoundEvent, 0, 0, PoseEvent, 2, 20, EndEvent, 0, 0)
    End Sub

    Public Sub AddAction(id As Integer, ParamArray events As Integer())
        Actions.Add(New KeyValuePair(Of Integer, Integer())(id, events))
    End Sub

    ''' <summary>
    ''' 8000 one-byte mono samples per second make 8 bytes per ms, so Wav(50) has 400 data bytes
    ''' after a 44-byte header.
    ''' </summary>
    Public Shared Function Wav(ms As Integer) As Byte()
        Dim data = ms * 8
        Using m As New MemoryStream(), w As New BinaryWriter(m)
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + data) : w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            ' PCM format 1, one channel, 8000 Hz, byte rate 8000, block align 1, 8 bits;
            ' DsWavMixer derives 400 * 1000 / 8000 = 50 ms from these.
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000) : w.Write(CShort(1)) : w.Write(CShort(8))
            ' 128 is the midpoint of unsigned 8-bit samples, which is silence.
            w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(data) : w.Write(Enumerable.Repeat(CByte(128), data).ToArray())
            Return m.ToArray()
        End Using
    End Function

    Public Function Bytes() As Byte()
        Dim latin1 = Text.Encoding.GetEncoding(28591)
        Using m As New MemoryStream(), w As New BinaryWriter(m)
            Dim str = Sub(s As String)
                          w.Write(CUShort(s.Length)) : w.Write(latin1.GetBytes(s))
                      End Sub
            Dim blob = Sub(b As Byte())
                           w.Write(CUInt(b.Length)) : w.Write(b)
                       End Sub
            ' Offsets 0 to 9: magic, a 16-bit zero Load skips, format version 1, and the name
            ' length.
            w.Write(Magic) : w.Write(CUShort(0)) : w.Write(CUShort(1)) : w.Write(CUShort(Name.Length))
            ' End-of-header 18 + name length puts the body right after the name; the size at
            ' offset 14 is written as 0 and patched below.
            w.Write(CUInt(18 + Name.Length)) : w.Write(CUInt(0)) : w.Write(latin1.GetBytes(Name))
            str(Description) : str(Version)
            w.Write(CUShort(Width)) : w.Write(CUShort(Height)) : w.Write(CShort(ImageShow)) : w.Write(CShort(PickMeId))
            w.Write(CUShort(Phrases.Count))
            Phrases.ForEach(str)
            w.Write(CUShort(Poses.Count))
            For Each c In Poses
                Using bmp As New Bitmap(Width, Height), g = Graphics.FromImage(bmp), png As New MemoryStream()
                    g.Clear(c)
                    bmp.Save(png, ImageFormat.Png)
                    blob(png.ToArray())
                End Using
            Next
            w.Write(CUShort(SoundMs.Count))
            SoundMs.ForEach(Sub(ms) blob(Wav(ms)))
            w.Write(CUShort(Actions.Count))
            For Each a In Actions
                ' Events are kept flat as triples, so the count is the array length divided by 3.
                w.Write(CShort(a.Key)) : w.Write(CUShort(a.Value.Length \ 3))
                For i = 0 To a.Value.Length - 1 Step 3
                    w.Write(CByte(a.Value(i))) : w.Write(CShort(a.Value(i + 1))) : w.Write(CUShort(a.Value(i + 2)))
                Next
            Next
            w.Flush()
            Dim result = m.ToArray()
            ' The real length goes into offset 14 once everything is written, matching Load's size
            ' check.
            BitConverter.GetBytes(CUInt(result.Length)).CopyTo(result, 14)
            Return result
        End Using
    End Function

    ''' <summary>Writes the file to a fresh temporary path and returns it.</summary>
    Public Function Save(Optional data As Byte() = Nothing) As String
        ' A GUID name keeps each test's file apart; data lets a test write altered bytes such as a
        ' trimmed copy.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "zenlelio-" & Guid.NewGuid().ToString("N") & ".act")
        File.WriteAllBytes(path, If(data, Bytes()))
        Return path
    End Function
End Class
