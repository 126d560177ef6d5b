Imports MELRILIX.ClientPortal.Entity.Admin
Imports MELRILIX.ClientPortal.Entity.UserSecurity

Namespace Document.DAL.ClientPortal

    ''' <summary>The client portal's settings, security groups and users.</summary>
    <Transaction(TransactionOption.Supported)>
    Public Class ClientPortalDALC
        Inherits DALCBase

        ''' <summary>Runs a procedure whose one parameter @XmlInput is the entity's XML.</summary>
        Private Sub ExecuteXmlInput(ByVal spName As String, ByVal data As Object)
            ' BuildXml serializes data by its runtime type and keeps only the root element's outer
            ' XML, so the XML declaration is dropped. The text goes as a Text parameter, and the
            ' affected-row count is discarded. A Nothing entity fails at data.GetType() before any
            ' database call.
            ExecuteNonQuery(Connection.ConnectionString, spName, {Parameter("@XmlInput", SqlDbType.Text, BuildXml(data))})
        End Sub

        Public Sub AddFileAppsList(ByVal fileAppsList As FileAppsEntityList)
            ExecuteXmlInput("spCP_FileAppsInsert", fileAppsList)
        End Sub

        Public Sub AddSystemConfigList(ByVal systemConfigList As SystemConfigEntityList)
            ExecuteXmlInput("spCP_SystemConfigInsert", systemConfigList)
        End Sub

        Public Sub AddSearchConfig(ByVal searchConfigData As CP_SearchConfigEntity)
            ExecuteXmlInput("spCP_SearchConfigInsert", searchConfigData)
        End Sub

        Public Sub UpdateQuickSearch(ByVal quickSearchData As CP_QuickSearchEntity)
            ExecuteXmlInput("spCP_QuickSearchUpdate", quickSearchData)
        End Sub

        ''' <summary>Saves the user and its group memberships marked Add.</summary>
        Public Sub AddUser(ByVal userData As UserEntity)
            ' Because the XML comes from the runtime type, every serializable member of the user,
            ' including its membership entries, reaches spCP_UserInsert.
            ExecuteXmlInput("spCP_UserInsert", userData)
        End Sub

        Public Sub AddDefaultSecurityGroup(ByVal organizationCode As String)
            ' This method takes a plain VarChar organization code instead of entity XML.
            ExecuteNonQuery(Connection.ConnectionString, "spCP_DefaultSecurityGroupInsert", {Parameter("@OrganizationCode", SqlDbType.VarChar, organizationCode)})
        End Sub

        Public Function GetSecurityGroup(ByVal organizationCode As String) As AccessGroupList
            ' ReadXml closes the reader and the connection in its Finally block, even when
            ' deserialization throws.
            Return ReadXml(Of AccessGroupList)("spCP_SecurityGroupGet", {Parameter("@OrganizationCode", SqlDbType.VarChar, organizationCode)})
        End Function

    End Class

End Namespace
