Imports MELRILIX.Document.Entity.Organization

Namespace Document.DAL.Organization

    ''' <summary>Data access for an organization's named settings.</summary>
    <Transaction(TransactionOption.Supported)> Public Class OrganizationConfigurationDALC
        Inherits PfxBaseService

        ''' <summary>Sends the requested entries as XML and reads them back with their values.</summary>
        Public Function GetOrganizationConfiguration(ByVal configurationList As OrganizationConfigurationList) As OrganizationConfigurationList
            Dim oReader As XmlReader = Nothing
            Dim ser As New XmlSerializer(GetType(OrganizationConfigurationList))
            Dim oParams(0) As SqlParameter
            Try
                Dim stream As New MemoryStream
                ser.Serialize(stream, configurationList)
                stream.Position = 0
                Dim xmlReader As New XmlTextReader(stream)
                xmlReader.MoveToContent()
                oParams(0) = New SqlParameter("@XmlInput", SqlDbType.Text)
                oParams(0).Value = xmlReader.ReadOuterXml
                xmlReader.Close()
                oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_OrganizationConfigurationGet", oParams)
                Return CType(ser.Deserialize(oReader), OrganizationConfigurationList)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                End If
                CloseConnection()
            End Try
        End Function

    End Class

End Namespace
