Imports MELRILIX.Document.Entity.Organization

Namespace Document.DAL.Organization

    <Transaction(TransactionOption.Supported)>
    Public Class OrganizationDALC
        Inherits PfxBaseService

        ''' <summary>The index server catalog settings, for client-portal or for document catalogs.</summary>
        Public Function GetCatalogCreationInfo(ByVal clientPortal As Boolean) As CatalogEntity
            Dim oReader As XmlReader = Nothing
            Dim oParams(0) As SqlParameter
            Try
                oParams(0) = New SqlParameter("@ClientPortal", SqlDbType.Bit)
                oParams(0).Value = clientPortal
                oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_CatalogCreationInfoGet", oParams)
                Return CType(New XmlSerializer(GetType(CatalogEntity)).Deserialize(oReader), CatalogEntity)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                End If
                CloseConnection()
            End Try
        End Function

    End Class

End Namespace
