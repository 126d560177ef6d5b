Imports MELRILIX.Document.Entity.Admin

Namespace Document.DAL.EmailNotification

    ''' <summary>
    ''' EmailConfigureDALC answers two questions about an organization's email setup for an event:
    ''' whether one exists, and what it is.
    ''' </summary>
    <Transaction(TransactionOption.Supported)>
    Public Class EmailConfigureDALC
        Inherits DALCBase

        ''' <summary>
        ''' A new parameter array is built on every call, because an ADO.NET SqlParameter can belong
        ''' to only one command's parameter collection at a time.
        ''' </summary>
        Private Shared Function EventParams(ByVal organizationCode As String, ByVal eventType As String) As SqlParameter()
            Return {Parameter("@OrganizationCode", SqlDbType.VarChar, organizationCode), Parameter("@EventType", SqlDbType.VarChar, eventType)}
        End Function

        ''' <summary>True when the organization has a message for the event.</summary>
        Public Function IsEmailConfigured(ByVal organizationCode As String, ByVal eventType As String) As Boolean
            ' CBool converts the scalar, so a numeric 0 gives False and any other number gives
            ' True.
            Return CBool(ExecuteScalarData("spDOC_EmailConfiguredExists", CommandType.StoredProcedure, EventParams(organizationCode, eventType)))
        End Function

        ''' <summary>The organization's message for the event.</summary>
        Public Function GetEmailConfiguration(ByVal organizationCode As String, ByVal eventType As String) As EmailConfigEntity
            ' The same two parameters select the configuration, and its XML is deserialized into
            ' an EmailConfigEntity.
            Return ReadXml(Of EmailConfigEntity)("spDOC_EmailConfigurationGet", EventParams(organizationCode, eventType))
        End Function

    End Class

End Namespace
