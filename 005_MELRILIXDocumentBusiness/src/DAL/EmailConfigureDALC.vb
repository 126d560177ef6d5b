Imports MELRILIX.Document.Entity.Admin

Namespace Document.DAL.EmailNotification

    <Transaction(TransactionOption.Supported)>
    Public Class EmailConfigureDALC
        Inherits PfxBaseService

        Private Function EventParams(ByVal organizationCode As String, ByVal eventType As String) As SqlParameter()
            Dim oParams(1) As SqlParameter
            oParams(0) = New SqlParameter("@OrganizationCode", SqlDbType.VarChar, 15)
            oParams(0).Value = organizationCode
            oParams(1) = New SqlParameter("@EventType", SqlDbType.VarChar, 50)
            oParams(1).Value = eventType
            Return oParams
        End Function

        ''' <summary>True when the organization has a message for the event.</summary>
        Public Function IsEmailConfigured(ByVal organizationCode As String, ByVal eventType As String) As Boolean
            Return CBool(ExecuteScalarData("spDOC_EmailConfiguredExists", CommandType.StoredProcedure, EventParams(organizationCode, eventType)))
        End Function

        ''' <summary>The organization's message for the event.</summary>
        Public Function GetEmailConfiguration(ByVal organizationCode As String, ByVal eventType As String) As EmailConfigEntity
            Dim oReader As XmlReader = Nothing
            Try
                oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_EmailConfigurationGet", EventParams(organizationCode, eventType))
                Return CType(New XmlSerializer(GetType(EmailConfigEntity)).Deserialize(oReader), EmailConfigEntity)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                End If
                CloseConnection()
            End Try
        End Function

    End Class

End Namespace
