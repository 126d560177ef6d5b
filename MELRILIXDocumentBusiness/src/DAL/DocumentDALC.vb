Imports MELRILIX.Document.Entity.Document

Namespace Document.DAL.Document

    ''' <summary>
    ''' DocumentDALC reads document lists keyed by GUID, joining a caller's transaction when one
    ''' exists.
    ''' </summary>
    <Transaction(TransactionOption.Supported)>
    Public Class DocumentDALC
        Inherits DALCBase

        Public Function GetDocumentByClient(ByVal clientGUID As String) As DocumentMetaDataEntityList
            ' New Guid parses clientGUID before any database access, so a malformed or missing
            ' string throws here and no procedure runs.
            Return ReadXml(Of DocumentMetaDataEntityList)("spDOC_DocumentByClientGet", {Parameter("@ClientGUID", SqlDbType.UniqueIdentifier, New Guid(clientGUID))})
        End Function

        ''' <summary>The versions of a document; version 0 gives all of them.</summary>
        Public Function GetDocumentVersion(ByVal documentGUID As String, ByVal version As Integer) As DocumentVersionEntityList
            ' Both parameters are built before the call, so a bad documentGUID fails before the
            ' procedure runs. The version value is passed as an Int.
            Return ReadXml(Of DocumentVersionEntityList)("spDOC_DocumentVersionGet",
                {Parameter("@DocumentGUID", SqlDbType.UniqueIdentifier, New Guid(documentGUID)), Parameter("@Version", SqlDbType.Int, version)})
        End Function

        ''' <summary>The client's portal check-in files waiting for approval.</summary>
        Public Function GetPublishApprovalDocumentList(ByVal clientGUID As String) As PortalCheckInDocumentEntityList
            ' The client GUID is parsed the same way, and the procedure's XML is deserialized into
            ' the check-in list.
            Return ReadXml(Of PortalCheckInDocumentEntityList)("spDOC_PublishApprovalDocumentListGet", {Parameter("@ClientGUID", SqlDbType.UniqueIdentifier, New Guid(clientGUID))})
        End Function

    End Class

End Namespace
