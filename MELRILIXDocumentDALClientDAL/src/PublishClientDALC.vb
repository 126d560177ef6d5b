' Stores and reads client portal publishing data through stored procedures. Each write that
' carries an entity goes through BuildPublishClientXML: the publish list and the client and
' company creation entities. That method serializes whatever object it receives by its runtime
' type, and the resulting XML is sent as the single @XmlInput text parameter. GetPublishClient and
' GetUserList run XML-returning procedures and deserialize the reader into PublishClientList or
' PublishUserEntityList, closing the reader and connection in Finally. DocumentExists reads a
' scalar result. DeleteClientPortal sends client GUID, organization code and publish code
' together.
Imports MELRILIX.Document.PfxBaseServices
Imports MELRILIX.Document.Entity.Client
Imports System.EnterpriseServices
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO


<Transaction(TransactionOption.Supported)> _
Public Class PublishClientDALC
    Inherits PfxBaseService
    Implements IDisposable

#Region "IDisposable Support "

    ''' <summary>
    ''' Public disposal calls the overridable hook with disposing True and suppresses finalization.
    ''' Cleanup belongs in an override of that hook, which is empty here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    End Sub

#End Region


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to insert publish client information in the database
    ''' </summary>
    ''' <param name="PublishClientDataList">Client document xml.</param>
    ''' -----------------------------------------------------------------------------
    Public Overloads Sub AddPublishClient(ByVal PublishClientDataList As PublishClientList, ByVal UserID As String)

        Dim [paramArray](0) As SqlParameter
        Dim paramPublishClient As String
        ' The whole list is serialized into one XML text value, so the procedure receives every
        ' item in a single call.
        paramPublishClient = BuildPublishClientXML(PublishClientDataList)
        [paramArray](0) = New SqlParameter("@XmlInput", SqlDbType.Text)
        [paramArray](0).Value = paramPublishClient

        ExecuteNonQuery(Connection.ConnectionString, "spCP_ClientPortalPublishInsert", [paramArray])

    End Sub

    ''' <summary>
    ''' The parameter is typed Object and the serializer is built from its runtime type. That lets
    ''' this one method serialize PublishClientList, PublishClientCreateEntity and
    ''' PublishCompanyCreateEntity alike. Passing Nothing fails at GetType with a
    ''' NullReferenceException before anything is written.
    ''' </summary>
    Private Function BuildPublishClientXML(ByVal PublishClientDataList As Object) As String
        Dim xmls As XmlSerializer = Nothing
        Dim stream As MemoryStream = Nothing
        Dim XmlTextRdr As XmlTextReader = Nothing
        Dim PublishClientDataXML As String

        xmls = New XmlSerializer(PublishClientDataList.GetType)
        stream = New MemoryStream
        xmls.Serialize(stream, PublishClientDataList)
        ' The stream must be rewound after Serialize, or the reader would start at the end and
        ' find no content.
        stream.Position = 0
        XmlTextRdr = New XmlTextReader(stream)
        ' MoveToContent skips the XML declaration and leading whitespace, so only the root
        ' element's markup reaches @XmlInput.
        XmlTextRdr.MoveToContent()
        PublishClientDataXML = XmlTextRdr.ReadOuterXml
        ' Closing the reader also closes the MemoryStream it was built on.
        XmlTextRdr.Close()
        Return PublishClientDataXML
    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to update  publish client information in the database
    ''' </summary>
    ''' <param name="PublishClientDataList">PClient Publish XML.</param>
    ''' -----------------------------------------------------------------------------
    Public Overloads Sub UpdatePublishClient(ByVal PublishClientDataList As PublishClientList, ByVal UserID As String)

        Dim [paramArray](0) As SqlParameter
        Dim paramPublishClient As String
        ' This uses the same serialization as AddPublishClient; only the procedure that receives
        ' the XML differs.
        paramPublishClient = BuildPublishClientXML(PublishClientDataList)
        [paramArray](0) = New SqlParameter("@XmlInput", SqlDbType.Text)
        [paramArray](0).Value = paramPublishClient

        ExecuteNonQuery(Connection.ConnectionString, "spCP_ClientPortalPublishUpdate", [paramArray])

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to get document detail from the database
    ''' </summary>
    ''' <param name="ClientGUID">ClientGUID.</param>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function GetPublishClient(ByVal ClientGUID As String, ByVal UserId As String) As PublishClientList

        Dim XmlRdr As XmlReader = Nothing
        Dim xmls As XmlSerializer = Nothing

        Dim [paramArray](0) As SqlParameter

        Try
            ' The client GUID is sent as text, not as UniqueIdentifier, and is never parsed here.
            ' Its 36-character width fits the hyphenated form: 32 hex digits plus 4 hyphens.
            ' Anything longer is truncated to 36.
            [paramArray](0) = New SqlParameter("@ClientGUID", SqlDbType.VarChar, 36)
            [paramArray](0).Value = ClientGUID


            XmlRdr = ExecuteXmlReaderPfx(Connection.ConnectionString, "spCP_ClientPortalPublishGet", [paramArray])

            xmls = New XmlSerializer(GetType(PublishClientList))
            ' Deserialize reads the whole reader before Finally closes it. An exception is
            ' rethrown only after the reader and connection are closed.
            Return CType(xmls.Deserialize(XmlRdr), PublishClientList)

        Catch ex As Exception
            Throw ex
        Finally
            If XmlRdr IsNot Nothing Then
                XmlRdr.Close()
            End If
            CloseConnection()
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to insert publish client information in the database
    ''' </summary>
    ''' <param name="PublishClientCreationData">Client document xml.</param>
    ''' -----------------------------------------------------------------------------
    Public Overloads Sub AddPublishClientCreation(ByVal PublishClientCreationData As PublishClientCreateEntity, ByVal UserID As String)

        Dim [paramArray](0) As SqlParameter
        Dim paramPublishClientCreation As String
        ' The creation entity goes through the same Object-typed builder, so its XML shape comes
        ' from PublishClientCreateEntity's own serialization.
        paramPublishClientCreation = BuildPublishClientXML(PublishClientCreationData)
        [paramArray](0) = New SqlParameter("@XmlInput", SqlDbType.Text)
        [paramArray](0).Value = paramPublishClientCreation

        ExecuteNonQuery(Connection.ConnectionString, "spCP_ClientPortalClientCreation", [paramArray])

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to insert publish company information in the database
    ''' </summary>
    ''' <param name="PublishCompanyCreateData">Client document xml.</param>
    ''' -----------------------------------------------------------------------------
    Public Overloads Sub AddPublishCompanyCreation(ByVal PublishCompanyCreateData As PublishCompanyCreateEntity, ByVal UserID As String)

        Dim [paramArray](0) As SqlParameter
        Dim paramPublishCompanyCreation As String
        ' The company entity reuses the builder as well, so its root element comes from
        ' PublishCompanyCreateEntity.
        paramPublishCompanyCreation = BuildPublishClientXML(PublishCompanyCreateData)
        [paramArray](0) = New SqlParameter("@XmlInput", SqlDbType.Text)
        [paramArray](0).Value = paramPublishCompanyCreation

        ExecuteNonQuery(Connection.ConnectionString, "spCP_ClientPortalCompanyCreation", [paramArray])

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to get Client Portal User List
    ''' </summary>
    ''' <param name="PublishCode">ClientCode.</param>
    ''' -----------------------------------------------------------------------------
    Public Function GetUserList(ByVal PublishCode As Integer, ByVal UserId As String) As PublishUserEntityList

        Dim XmlRdr As XmlReader = Nothing
        Dim xmls As XmlSerializer = Nothing

        Dim [paramArray](0) As SqlParameter

        Try
            [paramArray](0) = New SqlParameter("@PublishCode", SqlDbType.Int)
            [paramArray](0).Value = PublishCode


            ' The list is selected by the integer publish code alone.
            XmlRdr = ExecuteXmlReaderPfx(Connection.ConnectionString, "spCP_ClientPortalUsersListGet", [paramArray])

            xmls = New XmlSerializer(GetType(PublishUserEntityList))
            ' The returned XML must have PublishUserEntityList's root element, or Deserialize
            ' throws InvalidOperationException before the cleanup runs.
            Return CType(xmls.Deserialize(XmlRdr), PublishUserEntityList)

        Catch ex As Exception
            Throw ex
        Finally
            If XmlRdr IsNot Nothing Then
                XmlRdr.Close()
            End If
            CloseConnection()
        End Try

    End Function

    ''' <summary>
    ''' Gets a boolean indicating whether the specified document exists in the Publish table
    ''' </summary>
    ''' <param name="ClientGUID">document ID</param>
    ''' <param name="OrgnizationCode">account code</param>
    ''' <returns>True if this document is published in client portal, otherwise False</returns>
    Public Function DocumentExists(ByVal ClientGUID As Guid, _
                                   ByVal OrgnizationCode As String) As Boolean

        Dim [ParamArray](1) As SqlParameter

        ' The client GUID is sent as UniqueIdentifier here, whereas GetPublishClient sends the
        ' same kind of key as 36-character text.
        [ParamArray](0) = New SqlParameter("@clientGUID", SqlDbType.UniqueIdentifier)
        [ParamArray](0).Value = ClientGUID

        [ParamArray](1) = New SqlParameter("@OrgnizationCode", SqlDbType.VarChar, 15)
        [ParamArray](1).Value = OrgnizationCode

        ' Unlike the other calls, ExecuteScalarData receives no connection string and takes an
        ' explicit CommandType. CType then turns the scalar into a Boolean: a Nothing result gives
        ' False, 0 gives False and any nonzero number gives True.
        Return CType(ExecuteScalarData("spCP_ClientPortalDocumentExists", CommandType.StoredProcedure, [ParamArray]), Boolean)

    End Function

    ''' <summary>
    ''' Deletes records from Publish table
    ''' </summary>
    ''' <param name="ClientGUID">document ID</param>
    ''' <param name="OrganizationCode">account code</param>
    ''' <param name="PublishCode">Publish Code</param>
    Public Sub DeleteClientPortal(ByVal ClientGUID As System.Guid, _
                                  ByVal OrganizationCode As String, _
                                  ByVal PublishCode As Integer, _
                                  ByVal UserId As String)

        Dim [paramArray](2) As SqlParameter

        [paramArray](0) = New SqlParameter("@ClientGUID", SqlDbType.UniqueIdentifier)
        [paramArray](0).Value = ClientGUID

        ' The organization code uses the same 15-character width as in DocumentExists; longer
        ' codes are truncated when sent.
        [paramArray](1) = New SqlParameter("@OrganizationCode", SqlDbType.VarChar, 15)
        [paramArray](1).Value = OrganizationCode

        [paramArray](2) = New SqlParameter("@PublishCode", SqlDbType.Int)
        [paramArray](2).Value = PublishCode

        ' All three keys go to the procedure together, so one call is scoped by client,
        ' organization and publish code at once.
        ExecuteNonQuery(Connection.ConnectionString, "spCP_ClientPortalDelete", [paramArray])

    End Sub


End Class
