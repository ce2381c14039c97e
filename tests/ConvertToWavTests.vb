Imports System.IO
Imports Xunit

Public Class ConvertToWavTests

    <Fact>
    Public Async Function ConvertsMp3IntoWholeWavStream() As Task
        Dim wav As New MemoryStream()
        Await Module1.ConvertToWavAsync(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Toccata.mp3"), wav)

        ' The placeholder lasts 2 s: 352800 bytes, give or take two MP3 frames of 1152 samples.
        Assert.InRange(WavFile.CheckWhole(wav.ToArray()), 352800 - 2 * 4608, 352800 + 2 * 4608)
    End Function

    <Fact>
    Public Async Function WritesWmaAsWavBesideSource() As Task
        Dim folder = WavFile.FolderWith("Pierne.wma")

        Dim wavName = Await Module1.TestFromConsoleAsync(Path.Combine(folder, "Pierne.wma"))

        Assert.Equal(Path.Combine(folder, "Pierne.wav"), wavName)
        WavFile.CheckWhole(File.ReadAllBytes(wavName))
    End Function

    <Fact>
    Public Async Function MissingOrNonAudioSourceThrows() As Task
        Dim folder = WavFile.FolderWith()
        Dim notAudio = Path.Combine(folder, "notes.mp3")
        File.WriteAllText(notAudio, "not audio")

        Await Assert.ThrowsAnyAsync(Of Exception)(Function() Module1.ConvertToWavAsync(Path.Combine(folder, "missing.mp3"), New MemoryStream()))
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() Module1.ConvertToWavAsync(notAudio, New MemoryStream()))
    End Function

End Class
