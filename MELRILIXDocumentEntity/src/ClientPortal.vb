Namespace Global.MELRILIX.ClientPortal.Entity.Admin

    ''' <summary>The application a portal opens files of one extension with.</summary>
    Public Class FileAppsEntity
        Public Property AccountID As Integer
        Public Property OrganizationCode As String
        Public Property FileExtension As String
        Public Property ApplicationName As String
    End Class

    ''' <summary>
    ''' Adds no members, so it behaves exactly as List(Of FileAppsEntity) and can be passed wherever
    ''' one is expected.
    ''' </summary>
    Public Class FileAppsEntityList
        Inherits List(Of FileAppsEntity)
    End Class

    Public Class SystemConfigEntity
        Public Property OrganizationCode As String
        Public Property ConfigurationName As String
        Public Property ConfigurationValue As String
    End Class

    ''' <summary>
    ''' Holds the same three fields as the entities of OrganizationConfigurationList, but has no
    ''' FindEntityByConfigName, so a lookup by name goes through List.Find.
    ''' </summary>
    Public Class SystemConfigEntityList
        Inherits List(Of SystemConfigEntity)
    End Class

    ''' <summary>The fields a portal search shows, in order, separated by commas.</summary>
    Public Class CP_SearchConfigEntity
        Public Property OrganizationCode As String
        Public Property SearchName As String
        Public Property SearchFields As String
    End Class

    Public Class CP_QuickSearchEntity
        Public Property OrganizationCode As String
        Public Property SearchFields As String
    End Class

End Namespace

Namespace Global.MELRILIX.ClientPortal.Entity.UserSecurity

    ''' <summary>
    ''' Add is the only member and has the value 0, so a UserGroupEntity whose RowState is never set
    ''' still reads as Add.
    ''' </summary>
    Public Enum RowState
        Add
    End Enum

    Public Class UserEntity
        Public Property UserID As String
        Public Property FirstName As String
        Public Property Password As String
        ''' <summary>
        ''' Both reference properties stay Nothing until assigned, so code that reads
        ''' DefaultOrganization or the group list must set or check them first.
        ''' </summary>
        Public Property DocUserData As DocUserEntity
        Public Property UserGroupData As UserGroupList
    End Class

    Public Class DocUserEntity
        Public Property DefaultOrganization As String
    End Class

    Public Class AccessGroupEntity
        Public Property AccountId As Integer
        Public Property GroupCode As String
        Public Property OrganizationCode As String
    End Class

    Public Class AccessGroupList
        Inherits List(Of AccessGroupEntity)
    End Class

    ''' <summary>
    ''' Carries the same account, group and organization keys as AccessGroupEntity, plus a RowState.
    ''' </summary>
    Public Class UserGroupEntity
        Public Property AccountId As Integer
        Public Property GroupCode As String
        Public Property OrganizationCode As String
        Public Property RowState As RowState
    End Class

    Public Class UserGroupList
        Inherits List(Of UserGroupEntity)
    End Class

End Namespace
