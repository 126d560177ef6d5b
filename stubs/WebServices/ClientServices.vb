' Stands in for the outside ClientServices.asmx web service that holds client master
' records; it reads and updates rows of the PostgreSQL table "client".
Imports System.Xml
Imports System.Xml.Linq
Imports Npgsql

Public Class ClientServicesService
    Public Shared ReadOnly Ns As XNamespace = "http://data.melrilix.com/ClientServices"
    Private Const NotFound As String = "Client not found."

    Private ReadOnly connString As String

    Public Sub New(connString As String)
        Me.connString = connString
    End Sub

    Public Function Dispatch(call_ As XElement) As XElement
        If call_.Name = Ns + "GetClientXml" Then
            Dim isXml As Boolean
            Dim result As String = GetClientXml(Arg(call_, "clientGUID"), isXml)
            Return New XElement(Ns + "GetClientXmlResponse",
                New XElement(Ns + "GetClientXmlResult", result), New XElement(Ns + "isXml", isXml))
        ElseIf call_.Name = Ns + "UpdateClientXml" Then
            Dim success As Boolean
            Dim result As String = UpdateClientXml(Arg(call_, "clientXml"), success)
            Return New XElement(Ns + "UpdateClientXmlResponse",
                New XElement(Ns + "UpdateClientXmlResult", result), New XElement(Ns + "success", success))
        End If
        Throw New SoapClientException("Unknown ClientServices method: " & call_.Name.ToString())
    End Function

    ' Returns the row as XmlSerializer's ClientEntity XML, or "Client not found.".
    Private Function GetClientXml(clientGUID As String, ByRef isXml As Boolean) As String
        isXml = False
        Dim guid As Guid
        If Not Guid.TryParse(clientGUID, guid) Then Return NotFound
        Using connection As New NpgsqlConnection(connString)
            connection.Open()
            Using command As New NpgsqlCommand("select account_id, client_id, name1, primary_email from client where client_guid = @guid", connection)
                command.Parameters.AddWithValue("guid", guid)
                Using reader As NpgsqlDataReader = command.ExecuteReader()
                    If Not reader.Read() Then Return NotFound
                    Dim xsi As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"
                    Dim xsd As XNamespace = "http://www.w3.org/2001/XMLSchema"
                    Dim entity As New XElement("ClientEntity",
                        New XAttribute(XNamespace.Xmlns + "xsi", xsi.NamespaceName),
                        New XAttribute(XNamespace.Xmlns + "xsd", xsd.NamespaceName),
                        New XElement("commonInfo",
                            New XElement("Name1", reader.GetString(2)),
                            New XElement("id", New XElement("NewId", reader.GetString(1)), New XElement("ExistingId", reader.GetString(1))),
                            If(reader.IsDBNull(3), Nothing, New XElement("PrimaryEmail", reader.GetString(3))),
                            New XElement("ClientGUID", guid.ToString("D")),
                            New XElement("ExistingName", reader.GetString(2))),
                        New XElement("AccountID", reader.GetInt32(0)))
                    isXml = True
                    Return entity.ToString(SaveOptions.DisableFormatting)
                End Using
            End Using
        End Using
    End Function

    ' Writes Name1, NewId and PrimaryEmail of a ClientEntity XML to its row.
    Private Function UpdateClientXml(clientXml As String, ByRef success As Boolean) As String
        success = False
        Dim common As XElement
        Try
            common = XElement.Parse(If(clientXml, "")).Element("commonInfo")
        Catch ex As XmlException
            Return "Invalid client XML: " & ex.Message
        End Try
        If common Is Nothing Then Return "Invalid client XML: no commonInfo element."
        Dim guid As Guid
        If Not Guid.TryParse(common.Element("ClientGUID")?.Value, guid) Then Return "Invalid client XML: missing or malformed ClientGUID."
        Dim name1 As String = common.Element("Name1")?.Value
        Dim clientId As String = common.Element("id")?.Element("NewId")?.Value
        If name1 Is Nothing OrElse clientId Is Nothing Then Return "Invalid client XML: Name1 and id/NewId are required."
        Dim email As String = common.Element("PrimaryEmail")?.Value
        Using connection As New NpgsqlConnection(connString)
            connection.Open()
            Using command As New NpgsqlCommand("update client set name1 = @name1, client_id = @clientId, primary_email = @email, last_updated = now() where client_guid = @guid", connection)
                command.Parameters.AddWithValue("name1", name1)
                command.Parameters.AddWithValue("clientId", clientId)
                command.Parameters.Add(New NpgsqlParameter("email", NpgsqlTypes.NpgsqlDbType.Varchar) With {.Value = If(email, CObj(DBNull.Value))})
                command.Parameters.AddWithValue("guid", guid)
                Try
                    If command.ExecuteNonQuery() <> 1 Then Return NotFound
                Catch ex As PostgresException When ex.SqlState.StartsWith("22")
                    Return "Invalid client data: " & ex.MessageText
                End Try
            End Using
        End Using
        success = True
        Return "Client updated."
    End Function
End Class
