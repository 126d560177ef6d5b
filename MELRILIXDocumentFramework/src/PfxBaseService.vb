Namespace PfxBaseServices

    ''' <summary>
    ''' Base of every data access class: runs stored procedures through SqlClient. The connection
    ''' string is the calling program's connection string named MELRILIXDocument.
    ''' </summary>
    Public Class PfxBaseService
        Inherits System.EnterpriseServices.ServicedComponent

        Private baseConnection As SqlConnection

        ''' <summary>The instance's own connection, opened by the readers and closed by CloseConnection.</summary>
        Protected ReadOnly Property Connection As SqlConnection
            Get
                If baseConnection Is Nothing Then
                    baseConnection = New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("MELRILIXDocument").ConnectionString)
                End If
                Return baseConnection
            End Get
        End Property

        Protected Sub CloseConnection()
            If Not baseConnection Is Nothing AndAlso baseConnection.State <> ConnectionState.Closed Then
                baseConnection.Close()
            End If
        End Sub

        Private Shared Function CreateCommand(ByVal connection As SqlConnection, ByVal spName As String, ByVal parms As SqlParameter()) As SqlCommand
            Dim command As New SqlCommand(spName, connection)
            command.CommandType = CommandType.StoredProcedure
            If Not parms Is Nothing Then
                command.Parameters.AddRange(parms)
            End If
            Return command
        End Function

        ''' <summary>
        ''' Runs a procedure that returns XML, on the instance's connection, and reads the XML
        ''' it returns; the reader stays readable until the caller closes it.
        ''' </summary>
        Protected Function ExecuteXmlReaderPfx(ByVal connectionString As String, ByVal spName As String, ByVal parms As SqlParameter()) As XmlReader
            Dim text As String
            Using reader As SqlDataReader = ExecuteReader(Connection, spName, parms)
                text = ConcatReader(reader)
            End Using
            Dim settings As New XmlReaderSettings()
            settings.ConformanceLevel = ConformanceLevel.Fragment
            Return XmlReader.Create(New IO.StringReader(text), settings)
        End Function

        Protected Function ExecuteNonQuery(ByVal connectionString As String, ByVal spName As String, ByVal parms As SqlParameter()) As Integer
            Using ownConnection As New SqlConnection(connectionString)
                Return ExecuteNonQuery(ownConnection, spName, parms)
            End Using
        End Function

        Protected Function ExecuteNonQuery(ByVal connection As SqlConnection, ByVal spName As String, ByVal parms As SqlParameter()) As Integer
            If connection.State = ConnectionState.Closed Then
                connection.Open()
            End If
            Return CreateCommand(connection, spName, parms).ExecuteNonQuery()
        End Function

        ''' <summary>Opens the connection when it is closed; the caller closes it after the reader.</summary>
        Protected Function ExecuteReader(ByVal connection As SqlConnection, ByVal spName As String, ByVal parms As SqlParameter()) As SqlDataReader
            If connection.State = ConnectionState.Closed Then
                connection.Open()
            End If
            Return CreateCommand(connection, spName, parms).ExecuteReader()
        End Function

        Protected Function ExecuteScalarData(ByVal spName As String, ByVal commandType As CommandType, ByVal parms As SqlParameter()) As Object
            Using ownConnection As New SqlConnection(Connection.ConnectionString)
                ownConnection.Open()
                Dim command As SqlCommand = CreateCommand(ownConnection, spName, parms)
                command.CommandType = commandType
                Return command.ExecuteScalar()
            End Using
        End Function

        ''' <summary>Runs a procedure and returns the text of its rows.</summary>
        Protected Function ExecuteStoredProcXml(ByVal connectionString As String, ByVal spName As String, ByVal parms As SqlParameter()) As String
            Using ownConnection As New SqlConnection(connectionString)
                Using reader As SqlDataReader = ExecuteReader(ownConnection, spName, parms)
                    Return ConcatReader(reader)
                End Using
            End Using
        End Function

        ''' <summary>Joins the first column of every row, as SQL Server splits long XML results into rows.</summary>
        Protected Function ConcatReader(ByVal reader As SqlDataReader) As String
            Dim text As New System.Text.StringBuilder()
            While reader.Read()
                If Not reader.IsDBNull(0) Then
                    text.Append(reader.GetValue(0).ToString())
                End If
            End While
            Return text.ToString()
        End Function

        ''' <summary>Removes the characters that XML 1.0 does not allow.</summary>
        Protected Function FilterXmlChars(ByVal text As String) As String
            Dim filtered As New System.Text.StringBuilder(text.Length)
            Dim i As Integer = 0
            While i < text.Length
                If XmlConvert.IsXmlChar(text(i)) Then
                    filtered.Append(text(i))
                ElseIf i + 1 < text.Length AndAlso XmlConvert.IsXmlSurrogatePair(text(i + 1), text(i)) Then
                    filtered.Append(text(i)).Append(text(i + 1))
                    i += 1
                End If
                i += 1
            End While
            Return filtered.ToString()
        End Function

        ''' <summary>True when a procedure's result is an error document: a root element named Error.</summary>
        Protected Function IsErrorXml(ByVal text As String) As Boolean
            Dim trimmed As String = text.TrimStart()
            Return trimmed.StartsWith("<Error>", StringComparison.Ordinal) OrElse trimmed.StartsWith("<Error ", StringComparison.Ordinal)
        End Function

    End Class

End Namespace
