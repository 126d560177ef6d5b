Namespace EmailNotification

    ''' <summary>
    ''' Each of these three enums has one member, with value 0.
    ''' </summary>
    Public Enum EmailEventType
        newClientCreation
    End Enum

    Public Enum PortalDocumentType
        Folder
    End Enum

    Public Enum EmailUserType
        PortalUser
    End Enum

End Namespace
