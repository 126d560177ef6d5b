Imports MELRILIX.Document.Entity.Organization

Namespace Document.DAL.Organization

    ''' <summary>Data access for an organization's named settings.</summary>
    <Transaction(TransactionOption.Supported)> Public Class OrganizationConfigurationDALC
        Inherits DALCBase

        ''' <summary>Sends the requested entries as XML and reads them back with their values.</summary>
        Public Function GetOrganizationConfiguration(ByVal configurationList As OrganizationConfigurationList) As OrganizationConfigurationList
            Return ReadXml(Of OrganizationConfigurationList)("spDOC_OrganizationConfigurationGet", {Parameter("@XmlInput", SqlDbType.Text, BuildXml(configurationList))})
        End Function

    End Class

End Namespace
