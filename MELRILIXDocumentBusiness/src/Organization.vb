Imports MELRILIX.Document.Entity.Organization

Namespace Document.Business.Organization

    ''' <summary>
    ''' OrganizationConfiguration passes the whole request list to OrganizationConfigurationDALC. On
    ''' failure it logs and rethrows the original exception.
    ''' </summary>
    Public Class OrganizationConfiguration
        Inherits ServicedComponent

        ''' <summary>Fills ConfigurationValue of each requested (OrganizationCode, ConfigurationName).</summary>
        Public Function GetOrganizationConfiguration(ByVal configurationList As OrganizationConfigurationList) As OrganizationConfigurationList
            Try
                ' The input list is only read, to build the @XmlInput text. The result is a new
                ' list deserialized from the procedure's XML, not the one passed in.
                Return New DAL.Organization.OrganizationConfigurationDALC().GetOrganizationConfiguration(configurationList)
            Catch ex As Exception
                Dim logger As New DMSLogger(GetType(OrganizationConfiguration))
                logger.LogError(ex.Message, ex)
                ' A bare Throw keeps the original exception and stack trace for callers.
                Throw
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Organization reads the catalog creation settings and wraps failures in an
    ''' ApplicationException.
    ''' </summary>
    Public Class Organization
        Inherits ServicedComponent

        ''' <summary>The index server catalog settings: for client-portal catalogs when clientPortal is True.</summary>
        Public Function GetCatalogCreationInfo(ByVal clientPortal As Boolean) As CatalogEntity
            Try
                ' clientPortal is sent as a Bit parameter, so False selects the document catalog
                ' settings.
                Return New MELRILIX.Document.DAL.Organization.OrganizationDALC().GetCatalogCreationInfo(clientPortal)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(Organization))
                DMSLog.LogError(ex.Message, ex)
                ' Callers see the fixed message, and the original failure is kept as
                ' InnerException.
                Throw New ApplicationException("Get Catalog Creation Info Failed.", ex)
            End Try
        End Function

    End Class

    ''' <summary>
    ''' StorageArea passes the office ID and organization code to StorageAreaDALC.
    ''' </summary>
    Public Class StorageArea
        Inherits ServicedComponent

        Public Function GetStorageAreaList(ByVal officeID As Integer, ByVal organizationCode As String, ByVal userID As String) As StorageAreaList
            Try
                ' This runs spDOC_StorageAreaListGet with both values and deserializes a
                ' StorageAreaList.
                Return New MELRILIX.Document.DAL.Admin.StorageAreaDALC().GetStorageAreaList(officeID, organizationCode)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(StorageArea))
                DMSLog.LogError(ex.Message, ex)
                Throw New ApplicationException("Get Storage Area List Failed.", ex)
            End Try
        End Function

    End Class

End Namespace
