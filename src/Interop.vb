Imports System.Runtime.InteropServices

' Media Foundation as ConvertToWavAsync calls it; a parameterless member holds an uncalled method's vtable slot.
Public Class Interop

    ''' <summary>
    ''' Passed to MFStartup, which ConvertToWavAsync pairs with MFShutdown in its Finally block.
    ''' </summary>
    Public Const MF_VERSION As Integer = &H20070
    ''' <summary>
    ''' The hex literal fits Integer only as a negative value; ConvertToWavAsync passes it with
    ''' False to deselect streams before reselecting the first audio stream.
    ''' </summary>
    Public Const MF_SOURCE_READER_ALL_STREAMS As Integer = &HFFFFFFFE
    Public Const MF_SOURCE_READER_FIRST_AUDIO_STREAM As Integer = &HFFFFFFFD

    ''' <summary>
    ''' Apart from MFMediaType_Audio and MFAudioFormat_PCM, which are the values set under the major
    ''' type and subtype keys, these are attribute keys handed ByRef to SetGUID, SetUINT32 and
    ''' GetUINT32.
    ''' </summary>
    Public Shared ReadOnly MF_MT_MAJOR_TYPE As New Guid("48eba18e-f8c9-4687-bf11-0a74c9f96a8f")
    Public Shared ReadOnly MF_MT_SUBTYPE As New Guid("f7e34c9a-42e8-4714-b74b-cb29d72c35e5")
    Public Shared ReadOnly MFMediaType_Audio As New Guid("73647561-0000-0010-8000-00aa00389b71")
    Public Shared ReadOnly MFAudioFormat_PCM As New Guid("00000001-0000-0010-8000-00aa00389b71")
    Public Shared ReadOnly MF_MT_AUDIO_NUM_CHANNELS As New Guid("37e48bf5-645e-4c5b-89de-ada9e29b696a")
    Public Shared ReadOnly MF_MT_AUDIO_SAMPLES_PER_SECOND As New Guid("5faeeae7-0290-4c31-9e8a-c534f68d9dba")
    Public Shared ReadOnly MF_MT_AUDIO_BITS_PER_SAMPLE As New Guid("f2deb57f-40fa-4764-aa33-ed4f2d1ff669")
    ''' <summary>
    ''' Block alignment and average bytes per second are only read back, after SetCurrentMediaType,
    ''' from the type the reader settled on.
    ''' </summary>
    Public Shared ReadOnly MF_MT_AUDIO_BLOCK_ALIGNMENT As New Guid("322de230-9eeb-43bd-ab7a-ff412251541d")
    Public Shared ReadOnly MF_MT_AUDIO_AVG_BYTES_PER_SECOND As New Guid("1aab75c8-cfef-451c-ab95-ac034b8e1731")

    ''' <summary>
    ''' Normal is the only flag declared; with it, the 16-bit stereo PCM type yields the 18-byte
    ''' format body that CheckWhole in the tests expects.
    ''' </summary>
    Public Enum MFWaveFormatExConvertFlags
        MFWaveFormatExConvertFlag_Normal = 0
    End Enum

    ''' <summary>
    ''' With PreserveSig False, a failing HRESULT from these entry points is raised as an exception
    ''' instead of being returned, so a missing or unreadable source surfaces as a thrown call.
    ''' </summary>
    <DllImport("mfplat.dll", PreserveSig:=False)>
    Public Shared Sub MFStartup(Version As Integer, dwFlags As Integer)
    End Sub

    <DllImport("mfplat.dll", PreserveSig:=False)>
    Public Shared Sub MFShutdown()
    End Sub

    <DllImport("mfplat.dll", PreserveSig:=False)>
    Public Shared Sub MFCreateMediaType(<Out> ByRef ppMFType As IMFMediaType)
    End Sub

    ''' <summary>
    ''' ppWF receives COM task memory allocated by Media Foundation; the caller copies pcbSize bytes
    ''' from it and then frees it with Marshal.FreeCoTaskMem.
    ''' </summary>
    <DllImport("mfplat.dll", PreserveSig:=False)>
    Public Shared Sub MFCreateWaveFormatExFromMFMediaType(pMFType As IMFMediaType, ByRef ppWF As IntPtr, ByRef pcbSize As Integer, Flags As MFWaveFormatExConvertFlags)
    End Sub

    ''' <summary>
    ''' CharSet Unicode marshals the path as the UTF-16 string the wide URL parameter expects;
    ''' Nothing for pAttributes sends a null pointer, so no attributes are supplied.
    ''' </summary>
    <DllImport("mfreadwrite.dll", CharSet:=CharSet.Unicode, PreserveSig:=False)>
    Public Shared Sub MFCreateSourceReaderFromURL(pwszURL As String, pAttributes As IntPtr, <Out> ByRef ppSourceReader As IMFSourceReader)
    End Sub

    ''' <summary>
    ''' Calls through these interfaces go by vtable position after the IUnknown slots, so members
    ''' must keep their declaration order; removing or reordering any placeholder sends every later
    ''' call to the wrong native method.
    ''' </summary>
    <ComImport, Guid("70ae66f2-c809-4e4f-8915-bdcb406b7993"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFSourceReader
        Sub GetStreamSelection()
        Sub SetStreamSelection(dwStreamIndex As Integer, <MarshalAs(UnmanagedType.Bool)> fSelected As Boolean)
        Sub GetNativeMediaType()
        Sub GetCurrentMediaType(dwStreamIndex As Integer, <Out> ByRef ppMediaType As IMFMediaType)
        Sub SetCurrentMediaType(dwStreamIndex As Integer, pdwReserved As IntPtr, pMediaType As IMFMediaType)
        Sub SetCurrentPosition()
        ''' <summary>
        ''' The caller checks pdwStreamFlags before touching ppSample and stops on any nonzero
        ''' value; a control flag of 0 asks for a plain read.
        ''' </summary>
        Sub ReadSample(dwStreamIndex As Integer, dwControlFlags As Integer, ByRef pdwActualStreamIndex As Integer, ByRef pdwStreamFlags As Integer, ByRef pllTimestamp As Long, <Out> ByRef ppSample As IMFSample)
    End Interface

    <ComImport, Guid("44ae0fa8-ea31-4109-8d2e-4cae4997c555"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFMediaType
        Sub GetItem()
        Sub GetItemType()
        Sub CompareItem()
        Sub Compare()
        Sub GetUINT32(ByRef guidKey As Guid, ByRef punValue As UInt32)
        Sub GetUINT64()
        Sub GetDouble()
        Sub GetGUID()
        Sub GetStringLength()
        Sub GetString()
        Sub GetAllocatedString()
        Sub GetBlobSize()
        Sub GetBlob()
        Sub GetAllocatedBlob()
        Sub GetUnknown()
        Sub SetItem()
        Sub DeleteItem()
        Sub DeleteAllItems()
        Sub SetUINT32(ByRef guidKey As Guid, unValue As UInt32)
        Sub SetUINT64()
        Sub SetDouble()
        Sub SetGUID(ByRef guidKey As Guid, ByRef guidValue As Guid)
    End Interface

    <ComImport, Guid("c40a00f2-b93a-4d80-ae8c-5a1c634f58e4"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFSample
        Sub GetItem()
        Sub GetItemType()
        Sub CompareItem()
        Sub Compare()
        Sub GetUINT32()
        Sub GetUINT64()
        Sub GetDouble()
        Sub GetGUID()
        Sub GetStringLength()
        Sub GetString()
        Sub GetAllocatedString()
        Sub GetBlobSize()
        Sub GetBlob()
        Sub GetAllocatedBlob()
        Sub GetUnknown()
        Sub SetItem()
        Sub DeleteItem()
        Sub DeleteAllItems()
        Sub SetUINT32()
        Sub SetUINT64()
        Sub SetDouble()
        Sub SetGUID()
        Sub SetString()
        Sub SetBlob()
        Sub SetUnknown()
        Sub LockStore()
        Sub UnlockStore()
        Sub GetCount()
        Sub GetItemByIndex()
        Sub CopyAllItems()
        Sub GetSampleFlags()
        Sub SetSampleFlags()
        Sub GetSampleTime()
        Sub SetSampleTime()
        Sub GetSampleDuration()
        Sub SetSampleDuration()
        Sub GetBufferCount()
        Sub GetBufferByIndex()
        Sub ConvertToContiguousBuffer(<Out> ByRef ppBuffer As IMFMediaBuffer)
    End Interface

    <ComImport, Guid("045fa593-8799-42b8-bc8d-8968c6453507"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMFMediaBuffer
        ''' <summary>
        ''' The returned pointer stays valid only until Unlock; the caller passes Nothing for
        ''' pcbMaxLength because it uses only the current length.
        ''' </summary>
        Sub Lock(ByRef ppbBuffer As IntPtr, ByRef pcbMaxLength As Integer, ByRef pcbCurrentLength As Integer)
        Sub Unlock()
    End Interface

End Class
