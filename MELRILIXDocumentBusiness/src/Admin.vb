Imports MELRILIX.Document.Entity.Admin

Namespace Document.Business.Admin

    ''' <summary>
    ''' Each method of FolderAdmin makes a new data access object for one call and passes its
    ''' arguments on. On failure it logs the exception under FolderAdmin's type. The template method
    ''' then rethrows the exception unchanged, while the storage methods wrap it.
    ''' </summary>
    Public Class FolderAdmin
        Inherits ServicedComponent

        Public Function GetDirectoryTemplateDetail(ByVal dirTempCode As Integer, ByVal userID As String) As DirTemplateDetailEntityList
            Try
                ' The rows come from spDOC_DirectoryTemplateDetailGet as XML, with dirTempCode
                ' sent as @DirectoryTemplateKey. They are deserialized into the list.
                Return New DAL.Admin.DirectoryTemplateDALC().GetDirectoryTemplateDetail(dirTempCode)
            Catch ex As Exception
                Dim logger As New DMSLogger(GetType(FolderAdmin))
                logger.LogError(ex.Message, ex)
                ' A bare Throw keeps the original exception and its stack trace, so callers see
                ' the data layer's own exception type here.
                Throw
            End Try
        End Function

        ''' <summary>All storage areas.</summary>
        Public Function GetStorageArea(ByVal includeInactive As Boolean) As GlobalStorageList
            Try
                ' This calls spDOC_StorageAreaGet with no parameters, unlike GetStorageAreaNonAsp,
                ' which scopes the same procedure to an account and office.
                Return New MELRILIX.Document.DAL.Admin.StorageAreaDALC().GetStorageArea()
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(FolderAdmin))
                DMSLog.LogError(ex.Message, ex)
                ' Callers get an ApplicationException with a fixed message, and the original
                ' exception is kept as its InnerException.
                Throw New ApplicationException("Get Storage Area Failed.", ex)
            End Try
        End Function

        ''' <summary>The storage areas of an account's office.</summary>
        Public Function GetStorageAreaNonAsp(ByVal accountID As Integer, ByVal officeID As Integer, ByVal includeInactive As Boolean) As GlobalStorageList
            Try
                Return New MELRILIX.Document.DAL.Admin.StorageAreaDALC().GetStorageAreaNonAsp(accountID, officeID)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(FolderAdmin))
                DMSLog.LogError(ex.Message, ex)
                Throw New ApplicationException("Get Storage Area Failed.", ex)
            End Try
        End Function

        ''' <summary>Saves the entries marked Modified.</summary>
        Public Sub UpdateStorageArea(ByVal storageList As GlobalStorageList, ByVal userID As String)
            Try
                Dim storageAreaDL As New MELRILIX.Document.DAL.Admin.StorageAreaDALC()
                ' The whole list goes as one XML text value together with userID, so every entry
                ' is saved in a single procedure call.
                storageAreaDL.UpdateStorageArea(storageList, userID)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(FolderAdmin))
                DMSLog.LogError(ex.Message, ex)
                Throw New ApplicationException("Update Storage Area Failed.", ex)
            End Try
        End Sub

    End Class

End Namespace
