Imports System.IO
Imports Xunit

' One class, so that the tests that change the current folder run one at a time.
Public Class Module1Tests

    <Fact>
    Public Async Function ConvertsMp3IntoWholeWavStream() As Task
        ' A MemoryStream is seekable and starts empty at position 0, as ConvertToWavAsync needs
        ' for patching its header.
        Dim wav As New MemoryStream()
        ' 2 s × 44100 frames × 2 channels × 2 bytes = 352800, and one 1152-sample frame of 16-bit
        ' stereo is 1152 × 4 = 4608 bytes.
        Await Module1.ConvertToWavAsync(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Toccata.mp3"), wav)

        ' The placeholder lasts 2 s: 352800 bytes, give or take two MP3 frames of 1152 samples.
        Assert.InRange(CheckWhole(wav.ToArray()), 352800 - 2 * 4608, 352800 + 2 * 4608)
    End Function

    <Fact>
    Public Async Function MissingOrNonAudioSourceThrows() As Task
        ' With no inputs, FolderWith gives an empty folder into which only notes.mp3 is written,
        ' so missing.mp3 does not exist there.
        Directory.SetCurrentDirectory(FolderWith())
        File.WriteAllText("notes.mp3", "not audio")

        ' ThrowsAnyAsync accepts any exception type, derived ones included, so the test only
        ' requires that the conversion fails rather than completes.
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() Module1.ConvertToWavAsync("missing.mp3", New MemoryStream()))
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() Module1.ConvertToWavAsync("notes.mp3", New MemoryStream()))
    End Function

    <Fact>
    Public Sub MainWritesAndPrintsWavBesideEachInput()
        Directory.SetCurrentDirectory(FolderWith("Toccata.mp3", "Pierne.wma"))
        Dim output As New StringWriter()
        Console.SetOut(output)
        ' Main is expected to print each output's full path and to write each WAV beside its input
        ' in the current folder.
        Module1.Main()

        For Each name In {"Toccata.wav", "Pierne.wav"}
            Assert.Contains(Path.GetFullPath(name), output.ToString())
            CheckWhole(File.ReadAllBytes(name))
        Next
    End Sub

    <Fact>
    Public Async Function TestFromWin8AsyncWritesWholeWav() As Task
        Directory.SetCurrentDirectory(FolderWith("Toccata.mp3"))
        Await Module1.TestFromWin8Async()
        CheckWhole(File.ReadAllBytes("Toccata.wav"))
    End Function

    <Fact>
    Public Async Function ConvertToWavAsyncTestWritesWholeWavAtReturnedPath() As Task
        Directory.SetCurrentDirectory(FolderWith("Toccata.mp3"))
        CheckWhole(File.ReadAllBytes(Await Module1.ConvertToWavAsyncTest("Toccata.mp3")))
    End Function

    <Fact>
    Public Async Function ConvertToWavAsyncTestAppXWritesWholeWavInLocalFolder() As Task
        Directory.SetCurrentDirectory(FolderWith("Toccata.mp3"))
        Await Module1.ConvertToWavAsyncTest_AppX()
        CheckWhole(File.ReadAllBytes("LocalState/output.wav"))
    End Function

    ' Asserts a whole 16-bit stereo 44.1 kHz WAV with an 18-byte fmt chunk, not silence; returns its data size.
    Private Shared Function CheckWhole(wav As Byte()) As Integer
        ' Offsets assume a 20-byte prefix and an 18-byte WAVEFORMATEX body: format tag at 20 (1 is
        ' PCM), channels at 22, sample rate at 24 and bits per sample at 34, so "data" starts at
        ' 20 + 18 = 38 and the samples start at 46.
        Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(wav, 0, 4))
        Assert.Equal(wav.Length - 8, BitConverter.ToInt32(wav, 4))
        Assert.Equal("WAVEfmt ", Text.Encoding.ASCII.GetString(wav, 8, 8))
        Assert.Equal(18, BitConverter.ToInt32(wav, 16))
        Assert.Equal(1, BitConverter.ToInt16(wav, 20))
        Assert.Equal(2, BitConverter.ToInt16(wav, 22))
        Assert.Equal(44100, BitConverter.ToInt32(wav, 24))
        Assert.Equal(16, BitConverter.ToInt16(wav, 34))
        Assert.Equal("data", Text.Encoding.ASCII.GetString(wav, 38, 4))
        ' The data size must equal everything after the 46-byte header, which catches a size left
        ' at its zero placeholder.
        Assert.Equal(wav.Length - 46, BitConverter.ToInt32(wav, 42))
        Assert.Contains(wav.Skip(46), Function(b) b <> 0)
        Return wav.Length - 46
    End Function

    ' A new temporary folder holding copies of the named inputs.
    Private Shared Function FolderWith(ParamArray inputs As String()) As String
        ' A random name for each call keeps each test's outputs apart from those of earlier runs.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        For Each name In inputs
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(folder, name))
        Next
        Return folder
    End Function

End Class
