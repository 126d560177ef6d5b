Imports MELRILIX.Document.Entity.EmailNotification

Namespace Document.Business.EmailNotification

    ''' <summary>
    ''' EmailConfigure reads an organization's per-event email configuration through
    ''' EmailConfigureDALC.
    ''' </summary>
    Public Class EmailConfigure
        Inherits ServicedComponent

        Public Function IsEmailConfigured(ByVal organizationCode As String, ByVal eventType As EmailEventType, ByVal userID As String) As Boolean
            Try
                ' eventType.ToString() sends the enum member's name, not its number. The stored
                ' event type therefore has to match that name, and renaming a member changes the
                ' lookup.
                Return New MELRILIX.Document.DAL.EmailNotification.EmailConfigureDALC().IsEmailConfigured(organizationCode, eventType.ToString())
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(EmailConfigure))
                DMSLog.LogError(ex.Message, ex)
                Throw
            End Try
        End Function

        ''' <summary>Sends the event's message, its smart tags replaced, to the recipients its configuration names.</summary>
        Public Sub SendMail(ByVal accountID As Integer, ByVal officeID As Integer, ByVal organizationCode As String, ByVal userID As String, ByVal smartTags As Dictionary(Of String, String), ByVal eventType As EmailEventType, ByVal documentType As PortalDocumentType, ByVal target As String, ByVal userType As EmailUserType, ByVal extra As String)
            Try
                ' The configuration is loaded on every call.
                Dim emailData As MELRILIX.Document.Entity.Admin.EmailConfigEntity = New MELRILIX.Document.DAL.EmailNotification.EmailConfigureDALC().GetEmailConfiguration(organizationCode, eventType.ToString())
                Dim subject As String = emailData.Subject
                Dim body As String = emailData.Body
                ' Tags are replaced as plain, case-sensitive text, in the dictionary's enumeration
                ' order, in both subject and body. For example, the pair ([Name], Ann) turns "Dear
                ' [Name]" into "Dear Ann". A replacement value that contains a later tag's key is
                ' replaced again.
                For Each tag As KeyValuePair(Of String, String) In smartTags
                    subject = subject.Replace(tag.Key, tag.Value)
                    body = body.Replace(tag.Key, tag.Value)
                Next
                ' Server, sender and delivery come from the calling program's system.net/mailSettings.
                Using message As New System.Net.Mail.MailMessage()
                    ' MailAddressCollection.Add accepts a comma-separated string, so a Recipients
                    ' value with two comma-separated addresses adds two To recipients.
                    message.To.Add(emailData.Recipients)
                    message.Subject = subject
                    message.Body = body
                    ' The parameterless SmtpClient takes its host, port and credentials from the
                    ' calling program's configuration.
                    Dim smtp As New System.Net.Mail.SmtpClient()
                    ' Mono's SmtpClient takes only the network settings and sender from the config;
                    ' delivery method and pickup folder are taken from it here, as .NET does itself.
                    Dim mailSettings As System.Net.Configuration.SmtpSection = CType(System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"), System.Net.Configuration.SmtpSection)
                    smtp.DeliveryMethod = mailSettings.DeliveryMethod
                    smtp.PickupDirectoryLocation = mailSettings.SpecifiedPickupDirectory.PickupDirectoryLocation
                    ' Send is synchronous. A delivery failure reaches the Catch below to be logged
                    ' and rethrown, and Using still disposes the message.
                    smtp.Send(message)
                End Using
            Catch ex As Exception
                Dim DMSLog As New DMSLogger(GetType(EmailConfigure))
                DMSLog.LogError(ex.Message, ex)
                Throw
            End Try
        End Sub

    End Class

End Namespace
