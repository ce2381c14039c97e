' Stand-in for the Windows Runtime's Windows.Storage, which only a Windows app package has, with what
' ConvertToWavAsyncTest_AppX calls: the app's local folder is LocalState in the current directory.
Imports System.IO

Public Enum CreationCollisionOption
    ReplaceExisting = 1
End Enum

Public NotInheritable Class ApplicationData

    Public Shared ReadOnly Property Current As New ApplicationData()

    Public ReadOnly Property LocalFolder As New StorageFolder()

End Class

Public NotInheritable Class StorageFolder

    Public Function CreateFileAsync(desiredName As String, options As CreationCollisionOption) As Task(Of StorageFile)
        Return Task.FromResult(New StorageFile With {.Path = Path.Combine(Directory.CreateDirectory("LocalState").FullName, desiredName)})
    End Function

End Class

Public NotInheritable Class StorageFile

    Public Property Path As String

    Public Function OpenStreamForWriteAsync() As Task(Of Stream)
        Return Task.FromResult(Of Stream)(New FileStream(Path, FileMode.Create))
    End Function

End Class
