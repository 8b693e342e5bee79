Imports System.IO
Imports System.Threading
Imports Xunit

' One class: the stand-in fmodce.dll keeps process-wide state, so these tests run one at a time.
Public Class FMODTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a class instance for each test, so each test gets its own temporary folder for
    ''' its WAV files.
    ''' </summary>
    Private ReadOnly folder As DirectoryInfo = Directory.CreateTempSubdirectory("fmodtests")

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Recursive delete removes the folder together with every WAV file written into it.
        folder.Delete(True)
    End Sub

    ' Writes a PCM WAV file of silence: the 44-byte header and the data.
    Private Function Wav(ByVal rate As Integer, ByVal bits As Short, ByVal channels As Short, ByVal ms As Integer) As String
        ' Bytes per frame: 2 channels of 16 bits give 2 * 16 \ 8 = 4.
        Dim align As Short = channels * bits \ 8
        ' Whole frames first, then bytes: 22050 * 200 \ 1000 = 4410 frames, times 4 gives 17640.
        Dim size As Integer = (rate * ms \ 1000) * align
        Dim path As String = IO.Path.Combine(folder.FullName, $"sound_{rate}_{bits}_{channels}_{ms}.wav")
        Using w As New BinaryWriter(File.Create(path))
            ' The RIFF size 36 + size counts everything after its own 8 bytes: 36 header bytes
            ' plus the data.
            w.Write("RIFF".ToCharArray()) : w.Write(36 + size) : w.Write("WAVEfmt ".ToCharArray())
            ' 16 is the fmt chunk length and 1 marks PCM; byte rate is rate times bytes per frame.
            w.Write(16) : w.Write(CShort(1)) : w.Write(channels) : w.Write(rate) : w.Write(rate * align)
            w.Write(align) : w.Write(bits) : w.Write("data".ToCharArray()) : w.Write(size)
            ' A zeroed array is silence, and a size of 0 gives an empty array.
            w.Write(New Byte(size - 1) {})
        End Using
        Return path
    End Function

    <Fact>
    Public Sub Play_ReportsLengthInBytesAndMs()
        Using sound As New FMOD.FMOD()
            sound.Play(Wav(8000, 8, 1, 500))
            ' 8000 frames per second of one byte each, over 500 ms, gives 4000 bytes.
            Assert.Equal(4000, sound.Length1)
            Assert.Equal(500, sound.LengthMs)
            ' A second Play on the same player reports only the new file's lengths.
            sound.Play(Wav(22050, 16, 2, 200))
            Assert.Equal(17640, sound.Length1)
            Assert.Equal(200, sound.LengthMs)
        End Using
    End Sub

    <Fact>
    Public Sub Play_StopsAtTheEnd_PlayLoop_Wraps()
        Dim path As String = Wav(8000, 8, 1, 100)
        Using sound As New FMOD.FMOD()
            sound.Play(path)
            ' 350 ms outlasts the 100 ms sound, so one-shot playback has ended and Position rests
            ' at Length1.
            Thread.Sleep(350)
            Assert.Equal(CUInt(sound.Length1), sound.Position)
            sound.Play(path, 1)
            Thread.Sleep(350)
            Assert.Equal(CUInt(sound.Length1), sound.Position)
            sound.PlayLoop(path)
            Thread.Sleep(350)
            ' Looping wraps back to the start, so Position stays below the length.
            Assert.True(sound.Position < sound.Length1)
        End Using
    End Sub

    <Fact>
    Public Sub Position_Seeks()
        Using sound As New FMOD.FMOD()
            sound.Play(Wav(8000, 8, 1, 2000))
            ' 12000 of 16000 bytes; playback may move on after the seek, so only a range is
            ' checked.
            sound.Position = 12000
            Assert.True(sound.Position >= 12000 AndAlso sound.Position <= sound.Length1)
        End Using
    End Sub

    <Fact>
    Public Sub Stop1_And_Dispose_CloseTheStream()
        Dim path As String = Wav(8000, 8, 1, 500)
        Dim sound As New FMOD.FMOD(), other As New FMOD.FMOD()
        ' Stop1 before any Play must not throw.
        sound.Stop1()
        sound.Play(path)
        sound.Stop1()
        Assert.Equal(0, sound.Length1)
        ' A second Stop1, or Dispose after Stop1 or Dispose, must not close another player's stream.
        other.Play(path)
        sound.Stop1()
        sound.Dispose()
        Assert.Equal(4000, other.Length1)
        sound.Play(path)
        sound.Dispose()
        Assert.Equal(0, sound.Length1)
        other.Play(path)
        sound.Dispose()
        Assert.Equal(4000, other.Length1)
        ' A missing file must leave Length1 at 0 after Stop1.
        sound.Play(IO.Path.Combine(folder.FullName, "missing.wav"))
        sound.Stop1()
        Assert.Equal(0, sound.Length1)
    End Sub
End Class
