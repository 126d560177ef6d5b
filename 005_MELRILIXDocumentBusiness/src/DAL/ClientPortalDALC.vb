Imports MELRILIX.ClientPortal.Entity.Admin
Imports MELRILIX.ClientPortal.Entity.UserSecurity

Namespace Document.DAL.ClientPortal

    ''' <summary>The client portal's settings, security groups and users.</summary>
    <Transaction(TransactionOption.Supported)>
    Public Class ClientPortalDALC
        Inherits PfxBaseService

        ''' <summary>The entity as XmlSerializer writes it, root element only.</summary>
        Private Function BuildXml(ByVal data As Object) As String
            Dim stream As New MemoryStream()
            Dim xmls As New XmlSerializer(data.GetType())
            xmls.Serialize(stream, data)
            stream.Position = 0
            Dim oReader As New XmlTextReader(stream)
            oReader.MoveToContent()
            BuildXml = oReader.ReadOuterXml()
            oReader.Close()
        End Function

        ''' <summary>Runs a procedure whose one parameter @XmlInput is the entity's XML.</summary>
        Private Sub ExecuteXmlInput(ByVal spName As String, ByVal data As Object)
            Dim oParams(0) As SqlParameter
            oParams(0) = New SqlParameter("@XmlInput", SqlDbType.Text)
            oParams(0).Value = BuildXml(data)
            ExecuteNonQuery(Connection.ConnectionString, spName, oParams)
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
            ExecuteXmlInput("spCP_UserInsert", userData)
        End Sub

        Public Sub AddDefaultSecurityGroup(ByVal organizationCode As String)
            Dim oParams(0) As SqlParameter
            oParams(0) = New SqlParameter("@OrganizationCode", SqlDbType.VarChar, 15)
            oParams(0).Value = organizationCode
            ExecuteNonQuery(Connection.ConnectionString, "spCP_DefaultSecurityGroupInsert", oParams)
        End Sub

        Public Function GetSecurityGroup(ByVal organizationCode As String) As AccessGroupList
            Dim oReader As XmlReader = Nothing
            Dim oParams(0) As SqlParameter
            Try
                oParams(0) = New SqlParameter("@OrganizationCode", SqlDbType.VarChar, 15)
                oParams(0).Value = organizationCode
                oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spCP_SecurityGroupGet", oParams)
                Return CType(New XmlSerializer(GetType(AccessGroupList)).Deserialize(oReader), AccessGroupList)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                End If
                CloseConnection()
            End Try
        End Function

    End Class

End Namespace
