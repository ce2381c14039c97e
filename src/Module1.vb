Imports System.Runtime.InteropServices
Imports System.IO

Partial Module Module1

    <MTAThread>
    Sub Main()
        Console.WriteLine("[MP3] Toccata and Fugue in D Minor BWV565, JS Bach, played by Clara Venn on Tamburini organ")
        ' GetResult blocks Main until the WAV is fully written and rethrows the original exception
        ' rather than an AggregateException.
        Dim wavSourceName = TestFromConsoleAsync("Toccata.mp3").GetAwaiter().GetResult()
        Console.WriteLine(wavSourceName)
        ' now play the WAV file using Windows Media Player
        Using lplayer As Process = Process.Start("wmplayer.exe", """" & wavSourceName & """")
            ' Wait for the player to close, so the second conversion starts only after the first
            ' file has been heard.
            lplayer.WaitForExit()
        End Using
        Console.WriteLine("[WMA] Toccata in D Minor, Gabriel Pierne, played by Clara Venn")
        Dim wavSourceName2 As String
        wavSourceName2 = TestFromConsoleAsync("Pierne.wma").GetAwaiter().GetResult()
        Console.WriteLine(wavSourceName2)
        ' now play the WAV file using Windows Media Player
        Using lplayer As Process = Process.Start("wmplayer.exe", """" & wavSourceName2 & """")
            lplayer.WaitForExit()
        End Using
    End Sub

    Public Async Function TestFromConsoleAsync(src_url As String) As Task(Of String)
        ' write the WAV next to the source file and hand back its full path
        Dim wavName As String = Path.GetFullPath(Path.ChangeExtension(src_url, ".wav"))
        ' FileMode.Create overwrites any WAV left by an earlier run.
        Using wavStream As New FileStream(wavName, FileMode.Create)
            ' Awaiting inside Using keeps the stream open until conversion ends and closes it
            ' before the path is returned to the player.
            Await ConvertToWavAsync(src_url, wavStream)
        End Using
        Return wavName
    End Function

    Public Async Function TestFromWin8Async() As Task
        Const sourceURL As String = "Toccata.mp3"
        ' if using WinRT + file picker, we get a StorageFile instead file name
        ' but as a console app, no file pickers in Win8
        ' this is the "ready to go" block that works on Win 8.1
        Using wavStream As New FileStream("Toccata.wav", FileMode.Create) ' note FileMode!
            Await ConvertToWavAsync(sourceURL, wavStream)
        End Using
    End Function

End Module
