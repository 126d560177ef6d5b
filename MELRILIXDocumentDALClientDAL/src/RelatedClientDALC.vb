' Writes and reads RelatedClientList data through stored procedures. AddRelatedClient and
' UpdateRelatedClient serialize the list through BuildRelatedClientXML and send it as @XmlInput
' together with the caller's user id. DeleteRelatedClient sends only a client GUID.
' GetRelatedClientList deserializes the XML a procedure returns into a RelatedClientList, and
' closes the reader and connection in Finally.
Imports MELRILIX.Document.PfxBaseServices
Imports MELRILIX.Document.Entity.Client
Imports System.EnterpriseServices
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO


<Transaction(TransactionOption.Supported)> _
Public Class RelatedClientDALC
    Inherits PfxBaseService
    Implements IDisposable

#Region "IDisposable Support "

    ''' <summary>
    ''' Public disposal calls the overridable hook with disposing True and suppresses finalization.
    ''' The hook does nothing in this class.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    End Sub

#End Region


    ''' <summary>
    ''' Adds related client list
    ''' </summary>
    ''' <param name="RelatedClientDataList">Client document xml.</param>
    ''' <param name="UserID">user id</param>
    Public Overloads Sub AddRelatedClient(ByVal RelatedClientDataList As RelatedClientList, ByVal UserID As String)

        Dim [paramArray](1) As SqlParameter
        Dim paramRelatedClient As String
        paramRelatedClient = BuildRelatedClientXML(RelatedClientDataList)
        [paramArray](0) = New SqlParameter("@XmlInput", SqlDbType.Text)
        [paramArray](0).Value = paramRelatedClient
        ' Both Add and Update send the user id as VarChar(64), so an id longer than 64 characters
        ' is truncated when sent.
        [paramArray](1) = New SqlParameter("@UserID", SqlDbType.VarChar, 64)
        [paramArray](1).Value = UserID

        ExecuteNonQuery(Connection.ConnectionString, "spDOC_RelatedClientInsert", [paramArray])

    End Sub

    Private Function BuildRelatedClientXML(ByVal RelatedClientDataList As RelatedClientList) As String
        Dim xmls As XmlSerializer = Nothing
        Dim stream As MemoryStream = Nothing
        Dim XmlTextRdr As XmlTextReader = Nothing
        Dim RelatedClientDataXML As String

        ' The serializer is fixed to RelatedClientList, so this builder accepts and writes only
        ' that type.
        xmls = New XmlSerializer(GetType(RelatedClientList))
        stream = New MemoryStream
        xmls.Serialize(stream, RelatedClientDataList)
        ' The stream is rewound after Serialize, because a reader started at the end would find no
        ' content.
        stream.Position = 0
        XmlTextRdr = New XmlTextReader(stream)
        ' MoveToContent skips the XML declaration, so only the root element's markup becomes the
        ' @XmlInput text.
        XmlTextRdr.MoveToContent()
        RelatedClientDataXML = XmlTextRdr.ReadOuterXml
        ' Closing the reader also closes the MemoryStream it wraps.
        XmlTextRdr.Close()
        Return RelatedClientDataXML
    End Function


    ''' <summary>
    ''' Updates related client list
    ''' </summary>
    ''' <param name="RelatedClientDataList">Client document xml.</param>
    Public Overloads Sub UpdateRelatedClient(ByVal RelatedClientDataList As RelatedClientList, ByVal UserId As String)

        Dim [paramArray](1) As SqlParameter
        Dim paramRelatedClient As String
        ' This uses the same serialization and user id parameter as AddRelatedClient; only the
        ' procedure differs.
        paramRelatedClient = BuildRelatedClientXML(RelatedClientDataList)
        [paramArray](0) = New SqlParameter("@XmlInput", SqlDbType.Text)
        [paramArray](0).Value = paramRelatedClient
        [paramArray](1) = New SqlParameter("@UserID", SqlDbType.VarChar, 64)
        [paramArray](1).Value = UserId

        ExecuteNonQuery(Connection.ConnectionString, "spDOC_RelatedClientUpdate", [paramArray])

    End Sub

    ''' <summary>
    ''' Deletes related client
    ''' </summary>
    ''' <param name="ClientGUID"> related ClientGUID.</param>
    ''' <param name="UserId">user id</param>
    Public Overloads Sub DeleteRelatedClient(ByVal ClientGUID As Guid, ByVal UserId As String)

        Dim [paramArray](0) As SqlParameter

        [paramArray](0) = New SqlParameter("@ClientGUID", SqlDbType.UniqueIdentifier)
        ' The delete is keyed only by the client GUID, sent as UniqueIdentifier, and no user id
        ' accompanies it.
        [paramArray](0).Value = ClientGUID

        ExecuteNonQuery(Connection.ConnectionString, "spDOC_RelatedClientDelete", [paramArray])

    End Sub

    ''' <summary>
    ''' Gets related client list
    ''' </summary>
    ''' <param name="ClientGUID">ClientGUID.</param>
    ''' <param name="UserID">user id</param>
    Public Function GetRelatedClientList(ByVal ClientGUID As String, _
                                       ByVal UserId As String) As RelatedClientList

        Dim XmlRdr As XmlReader = Nothing
        Dim xmls As XmlSerializer = Nothing

        Dim [paramArray](0) As SqlParameter

        Try
            ' Here the GUID travels as 36-character text, while DeleteRelatedClient sends a Guid.
            ' Callers pass the hyphenated string form: 32 hex digits plus 4 hyphens.
            [paramArray](0) = New SqlParameter("@ClientGUID", SqlDbType.VarChar, 36)
            [paramArray](0).Value = ClientGUID


            XmlRdr = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_RelatedClientGetList", [paramArray])

            xmls = New XmlSerializer(GetType(RelatedClientList))
            ' Deserialize consumes the reader before Finally closes it. Returned XML without
            ' RelatedClientList's root element makes Deserialize throw InvalidOperationException.
            Return CType(xmls.Deserialize(XmlRdr), RelatedClientList)

        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing([paramArray]) Then
                [paramArray] = Nothing
            End If
            If Not IsNothing(xmls) Then
                xmls = Nothing
            End If
            If XmlRdr IsNot Nothing Then
                XmlRdr.Close()
            End If
            ' CloseConnection runs on both the success and failure paths, after the reader is
            ' closed.
            CloseConnection()
        End Try

    End Function

End Class
