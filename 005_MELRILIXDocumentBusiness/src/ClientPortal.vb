Imports MELRILIX.ClientPortal.Entity.Admin
Imports MELRILIX.ClientPortal.Entity.UserSecurity

Namespace ClientPortal.Business.Admin

    Public Class DocMetadataAdmin
        Inherits ServicedComponent

        Public Sub AddFileAppsList(ByVal fileAppsList As FileAppsEntityList, ByVal userID As String)
            Throw New NotImplementedException()
        End Sub

    End Class

    Public Class SetupAdmin
        Inherits ServicedComponent

        Public Sub AddSystemConfigList(ByVal systemConfigList As SystemConfigEntityList, ByVal userID As String)
            Throw New NotImplementedException()
        End Sub

    End Class

    Public Class CP_SearchConfiguration
        Inherits ServicedComponent

        Public Sub AddSearchConfig(ByVal searchConfigData As CP_SearchConfigEntity, ByVal userID As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateQuickSearch(ByVal quickSearchData As CP_QuickSearchEntity, ByVal userID As String)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace

Namespace ClientPortal.Business.UserSecurity

    Public Class SecurityGroup
        Inherits ServicedComponent

        ''' <summary>Creates the portal's default security groups.</summary>
        Public Sub AddDefaultSecurityGroup(ByVal organizationCode As String, ByVal userID As String)
            Throw New NotImplementedException()
        End Sub

        Public Function GetSecurityGroup(ByVal organizationCode As String, ByVal userID As String) As AccessGroupList
            Throw New NotImplementedException()
        End Function

    End Class

    Public Class User
        Inherits ServicedComponent

        ''' <summary>Saves the user and its group memberships.</summary>
        Public Sub AddUser(ByVal userData As UserEntity, ByVal userID As String)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
