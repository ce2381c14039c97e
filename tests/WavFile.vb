Imports System.IO
Imports Xunit

' Checks what the tests convert: a whole 16-bit stereo 44.1 kHz WAV with an 18-byte fmt chunk.
Module WavFile

    ''' <summary>Asserts that the bytes are a whole WAV that is not silence; returns its data size.</summary>
    Function CheckWhole(wav As Byte()) As Integer
        Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(wav, 0, 4))
        Assert.Equal(wav.Length - 8, BitConverter.ToInt32(wav, 4))
        Assert.Equal("WAVEfmt ", Text.Encoding.ASCII.GetString(wav, 8, 8))
        Assert.Equal(18, BitConverter.ToInt32(wav, 16))
        Assert.Equal(1, BitConverter.ToInt16(wav, 20))
        Assert.Equal(2, BitConverter.ToInt16(wav, 22))
        Assert.Equal(44100, BitConverter.ToInt32(wav, 24))
        Assert.Equal(16, BitConverter.ToInt16(wav, 34))
        Assert.Equal("data", Text.Encoding.ASCII.GetString(wav, 38, 4))
        Assert.Equal(wav.Length - 46, BitConverter.ToInt32(wav, 42))
        Assert.Contains(wav.Skip(46), Function(b) b <> 0)
        Return wav.Length - 46
    End Function

    ''' <summary>A new temporary folder holding copies of the named placeholder inputs.</summary>
    Function FolderWith(ParamArray inputs As String()) As String
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        For Each name In inputs
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(folder, name))
        Next
        Return folder
    End Function

End Module
