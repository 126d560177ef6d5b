Imports MELRILIX.Document.Entity.Document

Namespace Document.DAL.Document

    <Transaction(TransactionOption.Supported)>
    Public Class DocumentDALC
        Inherits PfxBaseService

        ''' <summary>Runs an XML procedure and reads its result as T.</summary>
        Private Function GetList(Of T)(ByVal spName As String, ByVal oParams As SqlParameter()) As T
            Dim oReader As XmlReader = Nothing
            Try
                oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, spName, oParams)
                Return CType(New XmlSerializer(GetType(T)).Deserialize(oReader), T)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                End If
                CloseConnection()
            End Try
        End Function

        Private Shared Function GuidParameter(ByVal name As String, ByVal guidString As String) As SqlParameter
            Dim param As New SqlParameter(name, SqlDbType.UniqueIdentifier)
            param.Value = New Guid(guidString)
            Return param
        End Function

        Public Function GetDocumentByClient(ByVal clientGUID As String) As DocumentMetaDataEntityList
            Return GetList(Of DocumentMetaDataEntityList)("spDOC_DocumentByClientGet", {GuidParameter("@ClientGUID", clientGUID)})
        End Function

        ''' <summary>The versions of a document; version 0 gives all of them.</summary>
        Public Function GetDocumentVersion(ByVal documentGUID As String, ByVal version As Integer) As DocumentVersionEntityList
            Dim versionParam As New SqlParameter("@Version", SqlDbType.Int)
            versionParam.Value = version
            Return GetList(Of DocumentVersionEntityList)("spDOC_DocumentVersionGet", {GuidParameter("@DocumentGUID", documentGUID), versionParam})
        End Function

        ''' <summary>The client's portal check-in files waiting for approval.</summary>
        Public Function GetPublishApprovalDocumentList(ByVal clientGUID As String) As PortalCheckInDocumentEntityList
            Return GetList(Of PortalCheckInDocumentEntityList)("spDOC_PublishApprovalDocumentListGet", {GuidParameter("@ClientGUID", clientGUID)})
        End Function

    End Class

End Namespace
