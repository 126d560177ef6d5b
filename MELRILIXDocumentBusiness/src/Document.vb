Imports MELRILIX.Document.Entity.Document

Namespace Document.Business.Document

    ''' <summary>
    ''' DiskConfiguration passes the account ID to DiskConfigurationDALC. On failure it logs and
    ''' rethrows the original exception.
    ''' </summary>
    Public Class DiskConfiguration
        Inherits ServicedComponent

        ''' <summary>The account's licensed disk space in MB.</summary>
        Public Function GetAllotedDiskSpace(ByVal accountID As Integer, ByVal userID As String) As Double
            Try
                ' The data layer reads the scalar from spDOC_AllottedDiskSpaceGet and converts it
                ' with CDbl.
                Return New MELRILIX.Document.DAL.Document.DiskConfigurationDALC().GetAllotedDiskSpace(accountID)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(DiskConfiguration))
                DMSLog.LogError(ex.Message, ex)
                ' Unlike the methods of DocumentServices, this one rethrows without wrapping, so
                ' callers see the original exception type.
                Throw
            End Try
        End Function

    End Class

    ''' <summary>
    ''' DocumentServices reads document lists through DocumentDALC and wraps every failure in an
    ''' ApplicationException.
    ''' </summary>
    Public Class DocumentServices
        Inherits ServicedComponent

        Public Function GetDocumentByClient(ByVal clientGUID As String, ByVal userID As String) As DocumentMetaDataEntityList
            Try
                ' clientGUID must be GUID text. The parse error a malformed value raises in the
                ' data layer is also caught, logged and wrapped below.
                Return New MELRILIX.Document.DAL.Document.DocumentDALC().GetDocumentByClient(clientGUID)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(DocumentServices))
                DMSLog.LogError(ex.Message, ex)
                ' Callers get only the fixed message; the cause, such as a FormatException from a
                ' malformed GUID, is kept in InnerException.
                Throw New ApplicationException("Get Document By Client Failed.", ex)
            End Try
        End Function

        ''' <summary>The versions of a document; version 0 gives all of them.</summary>
        Public Function GetDocumentVersion(ByVal documentGUID As String, ByVal version As Integer, ByVal userID As String) As DocumentVersionEntityList
            Try
                ' Both the document GUID and the version go to DocumentDALC, which parses the GUID
                ' before the procedure runs.
                Return New MELRILIX.Document.DAL.Document.DocumentDALC().GetDocumentVersion(documentGUID, version)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(DocumentServices))
                DMSLog.LogError(ex.Message, ex)
                Throw New ApplicationException("Get Document Version Failed.", ex)
            End Try
        End Function

    End Class

    ''' <summary>
    ''' PortalServices uses the same DocumentDALC as DocumentServices and the same log-and-wrap
    ''' failure handling.
    ''' </summary>
    Public Class PortalServices
        Inherits ServicedComponent

        Public Function GetPublishApprovalDocumentList(ByVal clientGUID As String, ByVal userID As String) As PortalCheckInDocumentEntityList
            Try
                ' The client GUID is parsed in the data layer, and the pending check-in files are
                ' read as XML.
                Return New MELRILIX.Document.DAL.Document.DocumentDALC().GetPublishApprovalDocumentList(clientGUID)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(PortalServices))
                DMSLog.LogError(ex.Message, ex)
                Throw New ApplicationException("Get Publish Approval Document List Failed.", ex)
            End Try
        End Function

    End Class

End Namespace
