Imports MELRILIX.Document.Entity.EmailNotification

Namespace Document.Business.EmailNotification

    Public Class EmailConfigure
        Inherits ServicedComponent

        Public Function IsEmailConfigured(ByVal organizationCode As String, ByVal eventType As EmailEventType, ByVal userID As String) As Boolean
            Throw New NotImplementedException()
        End Function

        ''' <summary>Sends the event's message, its smart tags replaced, to the recipients its configuration names.</summary>
        Public Sub SendMail(ByVal accountID As Integer, ByVal officeID As Integer, ByVal organizationCode As String, ByVal userID As String, ByVal smartTags As Dictionary(Of String, String), ByVal eventType As EmailEventType, ByVal documentType As PortalDocumentType, ByVal target As String, ByVal userType As EmailUserType, ByVal extra As String)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace

Namespace Document.Business.UserSecurity

    Public Class User
        Inherits ServicedComponent
    End Class

End Namespace
