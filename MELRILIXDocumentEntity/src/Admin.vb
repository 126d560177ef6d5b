Namespace Admin

    ''' <summary>A folder of a directory template; DirectoryName may hold nested folders ("Audit\Work").</summary>
    Public Class DirTemplateDetailEntity
        Public Property DirectoryName As String
        Public Property IsCaseware As Boolean
    End Class

    Public Class DirTemplateDetailEntityList
        Inherits List(Of DirTemplateDetailEntity)
    End Class

    ''' <summary>A storage area: a root folder for client documents with its size and usage in MB.</summary>
    Public Class GlobalStorageEntity
        Public Property SerialNo As Integer
        Public Property StorageName As String
        Public Property StoragePath As String
        Public Property DiskSize As Double
        Public Property DiskSizeUsed As Double
        Public Property RowState As MELRILIX.Document.Entity.Client.RowState
    End Class

    Public Class GlobalStorageList
        Inherits List(Of GlobalStorageEntity)

        Public Function FindEntityByStorageAreaPath(ByVal path As String) As GlobalStorageEntity
            Return Find(Function(e) e.StoragePath = path)
        End Function

        Public Function FindEntityBySerialNo(ByVal serialNo As Integer) As GlobalStorageEntity
            Return Find(Function(e) e.SerialNo = serialNo)
        End Function
    End Class

    ''' <summary>The message of an event: subject and body with smart tags; recipients separated by commas.</summary>
    Public Class EmailConfigEntity
        Public Property Subject As String
        Public Property Body As String
        Public Property Recipients As String
    End Class

End Namespace
