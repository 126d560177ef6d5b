Imports MELRILIX.ClientPortal.Entity.Admin
Imports MELRILIX.ClientPortal.Entity.UserSecurity

Namespace ClientPortal.Business.Admin

    ''' <summary>
    ''' DocMetadataAdmin works like the other classes in this file. Each method hands its entity to
    ''' a new ClientPortalDALC, which serializes it to XML for one stored procedure. Failures are
    ''' logged under the calling class's type and rethrown unchanged.
    ''' </summary>
    Public Class DocMetadataAdmin
        Inherits ServicedComponent

        Public Sub AddFileAppsList(ByVal fileAppsList As FileAppsEntityList, ByVal userID As String)
            Try
                Dim portalDL As New MELRILIX.Document.DAL.ClientPortal.ClientPortalDALC()
                ' The list is serialized whole and sent as @XmlInput to spCP_FileAppsInsert, so
                ' all entries go in one database call.
                portalDL.AddFileAppsList(fileAppsList)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(DocMetadataAdmin))
                DMSLog.LogError(ex.Message, ex)
                ' A bare Throw rethrows the same exception object with its original stack trace,
                ' so callers can still catch the data layer's exception type.
                Throw
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' SetupAdmin follows the same path: it serializes the entity, runs one procedure, and logs
    ''' then rethrows on failure.
    ''' </summary>
    Public Class SetupAdmin
        Inherits ServicedComponent

        Public Sub AddSystemConfigList(ByVal systemConfigList As SystemConfigEntityList, ByVal userID As String)
            Try
                Dim portalDL As New MELRILIX.Document.DAL.ClientPortal.ClientPortalDALC()
                ' The whole configuration list reaches spCP_SystemConfigInsert as a single XML
                ' document.
                portalDL.AddSystemConfigList(systemConfigList)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(SetupAdmin))
                DMSLog.LogError(ex.Message, ex)
                Throw
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Both methods of CP_SearchConfiguration use the same XML-input path and differ only in the
    ''' procedure they run.
    ''' </summary>
    Public Class CP_SearchConfiguration
        Inherits ServicedComponent

        Public Sub AddSearchConfig(ByVal searchConfigData As CP_SearchConfigEntity, ByVal userID As String)
            Try
                Dim portalDL As New MELRILIX.Document.DAL.ClientPortal.ClientPortalDALC()
                ' The search configuration entity is serialized by its runtime type and sent to
                ' spCP_SearchConfigInsert.
                portalDL.AddSearchConfig(searchConfigData)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(CP_SearchConfiguration))
                DMSLog.LogError(ex.Message, ex)
                Throw
            End Try
        End Sub

        Public Sub UpdateQuickSearch(ByVal quickSearchData As CP_QuickSearchEntity, ByVal userID As String)
            Try
                Dim portalDL As New MELRILIX.Document.DAL.ClientPortal.ClientPortalDALC()
                ' The quick search entity goes as XML to spCP_QuickSearchUpdate.
                portalDL.UpdateQuickSearch(quickSearchData)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(CP_SearchConfiguration))
                DMSLog.LogError(ex.Message, ex)
                Throw
            End Try
        End Sub

    End Class

End Namespace

Namespace ClientPortal.Business.UserSecurity

    ''' <summary>
    ''' SecurityGroup creates and reads groups keyed only by organization code, with no entity XML
    ''' involved.
    ''' </summary>
    Public Class SecurityGroup
        Inherits ServicedComponent

        ''' <summary>Creates the portal's default security groups.</summary>
        Public Sub AddDefaultSecurityGroup(ByVal organizationCode As String, ByVal userID As String)
            Try
                Dim portalDL As New MELRILIX.Document.DAL.ClientPortal.ClientPortalDALC()
                ' Only the organization code is sent, as VarChar. The set of groups created comes
                ' from spCP_DefaultSecurityGroupInsert, not from this code.
                portalDL.AddDefaultSecurityGroup(organizationCode)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(SecurityGroup))
                DMSLog.LogError(ex.Message, ex)
                Throw
            End Try
        End Sub

        Public Function GetSecurityGroup(ByVal organizationCode As String, ByVal userID As String) As AccessGroupList
            Try
                ' ReadXml deserializes the procedure's XML into an AccessGroupList. It closes the
                ' reader and the connection even when reading fails.
                Return New MELRILIX.Document.DAL.ClientPortal.ClientPortalDALC().GetSecurityGroup(organizationCode)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(SecurityGroup))
                DMSLog.LogError(ex.Message, ex)
                Throw
            End Try
        End Function

    End Class

    ''' <summary>
    ''' User saves a user through the same XML path as the admin classes above.
    ''' </summary>
    Public Class User
        Inherits ServicedComponent

        ''' <summary>Saves the user and its group memberships.</summary>
        Public Sub AddUser(ByVal userData As UserEntity, ByVal userID As String)
            Try
                Dim portalDL As New MELRILIX.Document.DAL.ClientPortal.ClientPortalDALC()
                ' The entire UserEntity, with its membership entries, becomes one XML value, so
                ' the user and its memberships are saved in the same procedure call.
                portalDL.AddUser(userData)
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(User))
                DMSLog.LogError(ex.Message, ex)
                Throw
            End Try
        End Sub

    End Class

End Namespace
