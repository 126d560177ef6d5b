Namespace Document.Business.FileIO

    ''' <summary>Folders on the file system.</summary>
    Public Class WinFolder

        Public Function Exists(ByVal path As String) As Boolean
            Return Directory.Exists(path)
        End Function

        Public Sub Create(ByVal path As String)
            Directory.CreateDirectory(path)
        End Sub

        ''' <summary>Deletes the folder and all that it holds.</summary>
        Public Sub Delete(ByVal path As String)
            Directory.Delete(path, True)
        End Sub

    End Class

    Public Class WinFile
    End Class

End Namespace
