Imports MELRILIX.Document.Entity.Organization

Namespace Document.DAL.Organization

    <Transaction(TransactionOption.Supported)>
    Public Class OrganizationDALC
        Inherits DALCBase

        ''' <summary>The index server catalog settings, for client-portal or for document catalogs.</summary>
        Public Function GetCatalogCreationInfo(ByVal clientPortal As Boolean) As CatalogEntity
            Return ReadXml(Of CatalogEntity)("spDOC_CatalogCreationInfoGet", {Parameter("@ClientPortal", SqlDbType.Bit, clientPortal)})
        End Function

    End Class

End Namespace
