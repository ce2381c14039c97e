' Decodes the first audio stream of a media file to 16-bit stereo 44100 Hz PCM through Media
' Foundation and writes it as a WAV file to a caller-supplied stream. ConvertToWavAsync starts
' Media Foundation and opens a source reader that decodes to that format. It writes a header built
' from the negotiated format, then copies each decoded sample to the stream. It then seeks back to
' fill in the two size fields. The two wrapper functions only choose where the output stream comes
' from: the desktop, or the app's local folder.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Threading
Imports Windows.Storage

Partial Module Module1

    ''' <summary>
    ''' Creates or overwrites output.wav on the current user's desktop, converts into it, and
    ''' returns that full path once the stream is closed.
    ''' </summary>
    Public Async Function ConvertToWavAsyncTest(sourceFileUri As String) As Task(Of String)
        Dim desktopPath As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\output.wav"
        Using destinationStream = New FileStream(desktopPath, FileMode.Create)
            Await ConvertToWavAsync(sourceFileUri, destinationStream)
        End Using
        Return desktopPath
    End Function

    ''' <summary>
    ''' Reads an MP3 packaged with the app and writes the result into the app's local data folder,
    ''' replacing any earlier output.wav.
    ''' </summary>
    Public Async Function ConvertToWavAsyncTest_AppX() As Task

        Dim sourceFileUri As String = "ms-appx:///Toccata.mp3"
        Dim outputFile As StorageFile = Await ApplicationData.Current.LocalFolder.CreateFileAsync("output.wav", CreationCollisionOption.ReplaceExisting)
        Using destinationStream As Stream = Await outputFile.OpenStreamForWriteAsync()
            Await ConvertToWavAsync(sourceFileUri, destinationStream)
        End Using

    End Function

    ''' <summary>
    ''' The stream must support seeking and writing, because the size fields are patched after all
    ''' audio has been written; the caller owns and closes it.
    ''' </summary>
    Public Async Function ConvertToWavAsync(sourceFileUri As String, destinationStream As Stream) As Task

        ' 1. MediaFoundation 開始
        Interop.MFStartup(Interop.MF_VERSION, 0)

        ' 2. SourceReader 取得
        Dim ppSourceReader As Interop.IMFSourceReader = Nothing
        Try
            Interop.MFCreateSourceReaderFromURL(sourceFileUri, Nothing, ppSourceReader)
            ' すべて非選択 + mp3ストリームを選択
            ppSourceReader.SetStreamSelection(Interop.MF_SOURCE_READER_ALL_STREAMS, False)
            ppSourceReader.SetStreamSelection(Interop.MF_SOURCE_READER_FIRST_AUDIO_STREAM, True)

            ' 4. 入力メディアタイプの取得
            Dim ppPcmInputMediaType As Interop.IMFMediaType = Nothing
            Interop.MFCreateMediaType(ppPcmInputMediaType)
            ppPcmInputMediaType.SetGUID(Interop.MF_MT_MAJOR_TYPE, Interop.MFMediaType_Audio)
            ppPcmInputMediaType.SetGUID(Interop.MF_MT_SUBTYPE, Interop.MFAudioFormat_PCM)
            ppPcmInputMediaType.SetUINT32(Interop.MF_MT_AUDIO_NUM_CHANNELS, 2)
            ppPcmInputMediaType.SetUINT32(Interop.MF_MT_AUDIO_BITS_PER_SAMPLE, 16)
            ppPcmInputMediaType.SetUINT32(Interop.MF_MT_AUDIO_SAMPLES_PER_SECOND, 44100)

            ' Setting only a partial PCM type lets the reader pick a decoder that produces it; the
            ' complete type is read back afterwards.
            ppSourceReader.SetCurrentMediaType(Interop.MF_SOURCE_READER_FIRST_AUDIO_STREAM, Nothing, ppPcmInputMediaType)
            ' マニュアル通り、設定が済んだらすぐにRelease 
            Marshal.FinalReleaseComObject(ppPcmInputMediaType)
            ppPcmInputMediaType = Nothing

            ' 5. WAV(入力) の出力タイプの取得
            Dim ppWavInputFormat As Interop.IMFMediaType = Nothing
            ' This full type supplies the format block that is written into the header.
            ppSourceReader.GetCurrentMediaType(Interop.MF_SOURCE_READER_FIRST_AUDIO_STREAM, ppWavInputFormat)

            Dim dwBlockAlign As UInt32 = Nothing
            ppWavInputFormat.GetUINT32(Interop.MF_MT_AUDIO_BLOCK_ALIGNMENT, dwBlockAlign)
            Dim dwAvgBytesPerSec As UInt32 = Nothing
            ppWavInputFormat.GetUINT32(Interop.MF_MT_AUDIO_AVG_BYTES_PER_SECOND, dwAvgBytesPerSec)

            Dim pWavInputFormat As IntPtr
            Dim dwWavInputFormatSize As Integer
            ' The format block is returned as unmanaged memory, which is copied and then freed
            ' with FreeCoTaskMem once it has been written.
            Interop.MFCreateWaveFormatExFromMFMediaType(ppWavInputFormat, pWavInputFormat, dwWavInputFormatSize, Interop.MFWaveFormatExConvertFlags.MFWaveFormatExConvertFlag_Normal)

            Dim WavInputFormat(dwWavInputFormatSize - 1) As Byte
            Marshal.Copy(pWavInputFormat, WavInputFormat, 0, dwWavInputFormatSize)

            ' ソースをオンオフする、無いとおかしい
            ppSourceReader.SetStreamSelection(Interop.MF_SOURCE_READER_FIRST_AUDIO_STREAM, True)

            Marshal.FinalReleaseComObject(ppWavInputFormat)
            ppWavInputFormat = Nothing

            ' 6. WAVヘッダの出力 (ソースにWAVDataHeaderがあるなら、いらない) Win10 IMFSinkWriter Class Remarks 《WAV Encoding》
            Dim WavFileHeader() As Byte = New Byte() {
                &H52, &H49, &H46, &H46, &H0, &H0, &H0, &H0, &H57, &H41, &H56, &H45, &H66, &H6D, &H74, &H20,
                CByte(dwWavInputFormatSize And &HFF),
                CByte(dwWavInputFormatSize >> 8 And &HFF),
                CByte(dwWavInputFormatSize >> 16 And &HFF),
                CByte(dwWavInputFormatSize >> 24 And &HFF)}
            ' The four zero bytes after the chunk tag hold the data size and are overwritten at
            ' the end; the header array likewise leaves bytes 4 to 7 zero until then.
            Dim WavDataHeader() As Byte = New Byte() {
                &H64, &H61, &H74, &H61, &H0, &H0, &H0, &H0}

            ' WAV形式をコピー
            Await destinationStream.WriteAsync(WavFileHeader, 0, WavFileHeader.Length)
            Await destinationStream.WriteAsync(WavInputFormat, 0, WavInputFormat.Length)
            Await destinationStream.WriteAsync(WavDataHeader, 0, WavDataHeader.Length)

            Marshal.FreeCoTaskMem(pWavInputFormat)

            ' attention:このヘッダをつけないと、.wavから"KSDataFormatSubTypePCM"を得ることができない

            ' 7 リーダーからの読み出し・書き込み開始
            ' ヘッダの総サイズ
            Dim dwHeaderSize As Integer = WavFileHeader.Length + dwWavInputFormatSize + WavDataHeader.Length
            ' デコード後の総サイズ,WAVデータサイズ
            Dim dwWavSize As Integer = Nothing
            Dim dwRiffSize As Integer

            ' Each pass reads one decoded sample, flattens it into a single buffer, and appends
            ' its bytes to the stream. The loop stops when ReadSample reports any nonzero stream
            ' flag, including end of stream.
            While (True)
                Dim pSample As Interop.IMFSample = Nothing
                Dim dwStreamFlags As Integer

                ppSourceReader.ReadSample(
                            Interop.MF_SOURCE_READER_FIRST_AUDIO_STREAM, 0, Nothing, dwStreamFlags, Nothing, pSample)

                If (dwStreamFlags <> 0) Then
                    pSample = Nothing
                    Exit While
                End If

                Dim pMediaBuffer As Interop.IMFMediaBuffer = Nothing
                pSample.ConvertToContiguousBuffer(pMediaBuffer)

                Dim pbBuffer As System.IntPtr
                Dim cbCurrentLength As Integer
                ' The pointer is valid only while the buffer is locked, so the copy and the write
                ' happen before Unlock.
                pMediaBuffer.Lock(pbBuffer, Nothing, cbCurrentLength)

                Dim pcmBuffer(cbCurrentLength - 1) As Byte
                Marshal.Copy(pbBuffer, pcmBuffer, 0, cbCurrentLength)

                ' ソースのライトサンプルの書き込み
                Await destinationStream.WriteAsync(pcmBuffer, 0, cbCurrentLength)

                dwWavSize += cbCurrentLength
                pMediaBuffer.Unlock()

                Marshal.FinalReleaseComObject(pMediaBuffer)

                pMediaBuffer = Nothing

                Marshal.FinalReleaseComObject(pSample)

                pSample = Nothing
            End While

            ' 8 終了
            dwRiffSize = dwHeaderSize + dwWavSize - 8
            destinationStream.Seek(4, SeekOrigin.Begin)
            ' BitConverter emits the machine's byte order, and these 4 bytes overwrite the
            ' placeholder at offset 4.
            Await destinationStream.WriteAsync(BitConverter.GetBytes(dwRiffSize), 0, 4)

            'dwHeaderSize-4の位置にデータブロックのbyteサイズ
            destinationStream.Seek(dwHeaderSize - 4, SeekOrigin.Begin)
            ' The data size goes just before the audio, at offset 42 in the 46-byte example.
            Await destinationStream.WriteAsync(BitConverter.GetBytes(dwWavSize), 0, 4)
        Finally
            ' RELEASE
            If ppSourceReader IsNot Nothing Then Marshal.FinalReleaseComObject(ppSourceReader)
            ppSourceReader = Nothing

            ' Runs whether or not conversion succeeded, pairing the MFStartup call.
            Interop.MFShutdown()
        End Try
    End Function

End Module
