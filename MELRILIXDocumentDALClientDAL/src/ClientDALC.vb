Imports System.EnterpriseServices

Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.IO
Imports System.Xml

Imports MELRILIX.Document.Entity.Admin
Imports MELRILIX.Document.Entity.Client

''' <summary>
''' Data access for client records and their document settings. Most reads run a stored procedure
''' that returns XML and deserialize it into an entity. In Finally they close the reader and call
''' the base CloseConnection. With Transaction(Supported) the component joins a caller's transaction
''' when one exists and runs without one otherwise.
''' </summary>
<Transaction(TransactionOption.Supported)> Public Class ClientDALC
    Inherits MELRILIX.Document.PfxBaseServices.PfxBaseService

    ''' <summary>
    ''' One field holds the service proxy for the instance. GetClientInfo, Add and Update each
    ''' replace it, so concurrent calls on the same object share this field.
    ''' </summary>
    Dim ClientService As com.melrilix.data.ClientServices

    Public Sub New()
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets client directory template
    ''' </summary>
    ''' <param name="ClientGUID"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' 	6/2/2007	Created
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function GetClientDirectoryTemplate(ByVal ClientGUID As String, ByVal CaseWare As Integer) As DirTemplateDetailEntityList
        Dim oReader As XmlReader = Nothing
        Dim ser As XmlSerializer = Nothing
        Dim oParams(1) As SqlParameter
        Try
            ' 36 characters fit the hyphenated GUID form: 32 hex digits plus 4 hyphens. The braced
            ' form needs 38 characters.
            oParams(0) = New SqlParameter("@ClientGUID", SqlDbType.VarChar, 36)
            oParams(0).Value = ClientGUID
            oParams(1) = New SqlParameter("@CaseWare", SqlDbType.Int)
            oParams(1).Value = CaseWare
            oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_ClientDirectoryTemplateGet", oParams)
            ser = New XmlSerializer(GetType(DirTemplateDetailEntityList))
            Return CType(ser.Deserialize(oReader), DirTemplateDetailEntityList)
        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            CloseConnection()
        End Try
    End Function

    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    ''' Gets clients count and organization template
    ''' </summary>
    ''' <param name="officeID"> the office ID for client count fetch </param>
    ''' <param name="organizationCode"> the organization code for client count fetch </param>
    ''' <returns>clients count for organization and organization template </returns>
    ''' <remarks>
    ''' </remarks>
    ''' 21st July 2015	Created
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function GetClientsCountTemplate(ByVal officeID As Integer, ByVal organizationCode As String, ByRef clientCount As Integer, ByRef organizationTemplate As String) As Boolean
        Dim params(3) As SqlParameter
        params(0) = New SqlParameter("@officeId", SqlDbType.Int)
        params(0).Value = officeID
        params(1) = New SqlParameter("@organizationCode", SqlDbType.VarChar, 15)
        params(1).Value = organizationCode
        params(2) = New SqlParameter("@clientsCount", SqlDbType.Int)
        params(2).Direction = ParameterDirection.Output
        ' An output parameter of a variable-length type needs a Size to receive its value. The
        ' template comes back cut to at most 52 characters.
        params(3) = New SqlParameter("@organizationTemplate", SqlDbType.VarChar, 52)
        params(3).Direction = ParameterDirection.Output

        ExecuteNonQuery(Connection.ConnectionString, "spDOC_ClientsCountTemplate", params)
        ' An output parameter that the procedure leaves NULL arrives as DBNull. CType to Integer
        ' cannot convert that and throws InvalidCastException.
        clientCount = CType(params(2).Value, Integer)
        organizationTemplate = CType(params(3).Value, String)
        Return True
    End Function
    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    ''' Gets client info for any given Client
    ''' </summary>
    ''' <param name="ClientGUID">GUID for a Client</param>
    ''' <param name="UserID">User ID</param>
    ''' <returns>ClientEntity</returns>
    ''' <remarks>
    ''' </remarks>
    ''' 6/1/2007	Created
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function GetClientInfo(ByVal ClientGUID As String, ByVal UserID As String) As ClientEntity
        Dim oReader As XmlReader = Nothing
        Dim ser As XmlSerializer = Nothing
        Dim objstringreader As StringReader = Nothing
        Dim isxml As Boolean = False
        Dim InfoXml As String
        Try
            ' Client info comes from the client web service, not a stored procedure. Finally
            ' closes only the two readers.
            ClientService = New com.melrilix.data.ClientServices
            InfoXml = ClientService.GetClientXml(UserID, ClientGUID, isxml)
            objstringreader = New System.IO.StringReader(InfoXml)
            oReader = New XmlTextReader(objstringreader)
            ser = New XmlSerializer(GetType(ClientEntity))
            Return CType(ser.Deserialize(oReader), ClientEntity)
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(objstringreader) Then
                objstringreader.Close()
                objstringreader = Nothing
            End If
            If Not IsNothing(oReader) Then
                oReader.Close()
                oReader = Nothing
            End If
        End Try
    End Function

    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    ''' Gets Document Client
    ''' </summary>
    ''' <param name="ClientGUIDString">GUID for a Client</param>
    ''' <param name="UserID">User ID</param>
    ''' <returns>ClientDocumentEntity</returns>
    ''' <remarks>
    ''' </remarks>
    ''' 4/12/2007	Created
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function GetDocumentClient(ByVal ClientGUIDString As String, ByVal UserID As String) As ClientDocumentEntity
        Dim oReader As XmlReader = Nothing
        Dim ser As XmlSerializer = Nothing
        Dim oParams(0) As SqlParameter
        Try
            ' The GUID is parsed before any database call. Malformed text throws FormatException,
            ' and Finally still calls CloseConnection.
            Dim clientGUID As New Guid(ClientGUIDString)
            oParams(0) = New SqlParameter("@clientGUID", SqlDbType.UniqueIdentifier)
            oParams(0).Value = clientGUID
            oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_DocumentClientGet", oParams)
            ser = New XmlSerializer(GetType(ClientDocumentEntity))
            Return CType(ser.Deserialize(oReader), ClientDocumentEntity)
        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            CloseConnection()
        End Try
    End Function

    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    ''' Gets Client List
    ''' </summary>
    ''' <param name="OrganizationCode">Character specifying the Organization Code</param>
    ''' <param name="OfficeId"> Integer specifying the office ID</param>
    ''' <param name="ClientName">Characters for the Client Name</param>
    ''' <param name="Searchtype">A Searchtype</param>
    '''   <param name="UserId">User Id</param> 
    ''' <returns>ClientDocumentEntityList</returns>
    ''' <remarks>
    ''' </remarks>
    ''' 4/11/2007	Created
    ''' <history>
    ''' </history> 
    ''' -----------------------------------------------------------------------------
    Public Function GetClientList(ByVal OrganizationCode As String, ByVal OfficeId As Integer, ByVal ClientName As String, ByVal Searchtype As SearchTypes, ByVal UserId As String) As ClientDocumentEntityList
        Dim oReader As XmlReader = Nothing
        Dim ser As XmlSerializer = Nothing
        Dim oParams(2) As SqlParameter
        Dim searchText As String
        Try
            oParams(0) = New SqlParameter("@OrganizationCode", SqlDbType.VarChar)
            oParams(0).Value = OrganizationCode
            oParams(1) = New SqlParameter("@OfficeId", SqlDbType.Int)
            oParams(1).Value = OfficeId
            ' Contains wraps the name in % on both ends, and any other search type only appends
            ' one. For example, "Smi" gives "%Smi%" or "Smi%". Because & treats Nothing as "", a
            ' null name gives "%%" or "%".
            If Searchtype = MELRILIX.Document.Entity.Client.SearchTypes.Contains Then
                searchText = "%" & ClientName & "%"
            Else
                searchText = ClientName & "%"
            End If
            oParams(2) = New SqlParameter("@ClientName", SqlDbType.VarChar)
            oParams(2).Value = searchText
            oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_ClientListGet", oParams)
            ser = New XmlSerializer(GetType(ClientDocumentEntityList))
            Return CType(ser.Deserialize(oReader), ClientDocumentEntityList)
        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            CloseConnection()
        End Try
    End Function
    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the list of Clients as per the given Olrganization Code and Office ID and based on given Client Info object's properties. 
    ''' </summary>
    ''' <param name="OrganizationCode">Character specifying the Organization Code</param>
    ''' <param name="OfficeId"> Integer specifying the office ID</param>
    ''' <param name="ClientData">The ClientDocumentEntity Object.</param>
    ''' <param name="Searchtype">A Searchtype.</param>
    ''' <param name="UserId">User Id.</param> 
    ''' <returns>Returns a ClientDocumentEntityList</returns> 
    ''' <remarks></remarks>
    ''' <history>
    ''' 8/26/2010	ClientListDAL object was modified for DE 1225
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function GetClientList(ByVal OrganizationCode As String, ByVal OfficeId As Integer, ByVal ClientData As ClientDocumentEntity, ByVal Searchtype As SearchTypes, ByVal UserId As String, Optional ByVal ExcludeClients As String = Nothing) As ClientDocumentEntityList
        Dim oReader As XmlReader = Nothing
        Dim ser As XmlSerializer = Nothing
        Dim oParams(6) As SqlParameter
        Dim searchText As String
        Try
            oParams(0) = New SqlParameter("@OrganizationCode", SqlDbType.VarChar)
            oParams(0).Value = OrganizationCode
            oParams(1) = New SqlParameter("@OfficeId", SqlDbType.Int)
            oParams(1).Value = OfficeId
            oParams(2) = New SqlParameter("@ClientId", SqlDbType.VarChar, 12)
            oParams(2).Value = ClientData.ClientID
            oParams(3) = New SqlParameter("@ClientName", SqlDbType.VarChar, 45)
            oParams(3).Value = ClientData.Name1
            oParams(4) = New SqlParameter("@Searchtype", SqlDbType.VarChar, 20)
            oParams(4).Value = Searchtype
            oParams(5) = New SqlParameter("@AccountID", SqlDbType.Int)
            oParams(5).Value = ClientData.AccountID
            oParams(6) = New SqlParameter("@ClientGUID", SqlDbType.UniqueIdentifier)
            ' This runs before the branch, so both procedures need ClientData.ClientGUID to be
            ' valid GUID text. Nothing or malformed text throws before any database call.
            oParams(6).Value = New System.Guid(ClientData.ClientGUID)

            ' In Visual Basic, comparing a String with Nothing by = treats Nothing as "". An empty
            ' exclusion list therefore also takes this branch and runs the procedure without
            ' exclusions.
            If ExcludeClients = Nothing Then
                oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_ClientListByClientEntityGet", oParams)
            Else
                If ClientData.ClientID = Nothing Or ClientData.ClientID = "" Then
                    searchText = ""
                ElseIf Searchtype = MELRILIX.Document.Entity.Client.SearchTypes.Contains Then
                    searchText = "%" & ClientData.ClientID & "%"
                Else
                    searchText = ClientData.ClientID & "%"
                End If
                ' The sized parameters at 2 and 3 are replaced by unsized ones, so the 12- and
                ' 45-character limits of the first branch do not apply to the patterns. For
                ' example, ID "AB" becomes "%AB%" with Contains and "AB%" otherwise, and an empty
                ' ID becomes "".
                oParams(2) = New SqlParameter("@clientId", SqlDbType.VarChar)
                oParams(2).Value = searchText

                ' An empty name is sent as "%%%", unlike an empty client ID, which is sent as "".
                If ClientData.Name1 = Nothing Or ClientData.Name1 = "" Then
                    searchText = "%%%"
                ElseIf Searchtype = MELRILIX.Document.Entity.Client.SearchTypes.Contains Then
                    searchText = "%" & ClientData.Name1 & "%"
                Else
                    searchText = ClientData.Name1 & "%"
                End If
                oParams(3) = New SqlParameter("@clientName", SqlDbType.VarChar)
                oParams(3).Value = searchText

                ' ReDim Preserve to index 4 keeps only the first five parameters and drops
                ' @AccountID and @ClientGUID. The exclude procedure therefore gets organization
                ' code, office, client ID pattern, name pattern and exclusion list, in that order.
                ReDim Preserve oParams(4)
                oParams(4) = New SqlParameter("@excludeList", SqlDbType.VarChar, 8000)
                oParams(4).Value = ExcludeClients

                oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_ClientListByClientEntityExcludeGet", oParams)
            End If

            ser = New XmlSerializer(GetType(ClientDocumentEntityList))
            Return CType(ser.Deserialize(oReader), ClientDocumentEntityList)
        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            CloseConnection()
        End Try
    End Function

    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    ''' Gets Client By Group ID
    ''' </summary>
    ''' <param name="OrganizationCode"> Character specifying the Organization Code </param>
    ''' <param name="OfficeId"> Integer specifying the office ID</param>
    ''' <param name="ClientGroupGuidString"> character specifying the Client Group GUID</param>
    '''  <param name="UserId"> the User Id</param>
    ''' <returns>ClientDocumentEntityList</returns>
    ''' <remarks>
    ''' </remarks>
    ''' 4/11/2007	Created
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function GetClientList(ByVal OrganizationCode As String, ByVal OfficeId As Integer, ByVal ClientGroupGuidString As String, ByVal UserId As String) As ClientDocumentEntityList
        Dim oReader As XmlReader = Nothing
        Dim ser As XmlSerializer = Nothing
        Dim oParams(2) As SqlParameter
        Try
            oParams(0) = New SqlParameter("@organizationCode", SqlDbType.VarChar)
            oParams(0).Value = OrganizationCode
            oParams(1) = New SqlParameter("@officeId", SqlDbType.Int)
            oParams(1).Value = OfficeId
            ' A malformed group GUID throws FormatException here, before the procedure runs.
            Dim clientGroupGuid As New Guid(ClientGroupGuidString)
            oParams(2) = New SqlParameter("@clientGroupGUID", SqlDbType.UniqueIdentifier)
            oParams(2).Value = clientGroupGuid
            oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_ClientListByClientGroupGet", oParams)
            ser = New XmlSerializer(GetType(ClientDocumentEntityList))
            Return CType(ser.Deserialize(oReader), ClientDocumentEntityList)
        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            CloseConnection()
        End Try
    End Function

    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    ''' Gets Clients
    ''' </summary>
    ''' <param name="OfficeID"> An Office ID.</param> 
    ''' <param name="ProjectFilter">A ProjectFilter.</param>
    ''' <returns>String</returns>
    ''' <remarks>
    ''' </remarks>
    ''' 4/4/2007	Created
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function GetClientList(ByVal OfficeID As Integer, ByVal ProjectFilter As Boolean) As String
        Dim oReader As XmlReader = Nothing
        Dim oParams(1) As SqlParameter
        Try
            oParams(0) = New SqlParameter("@OfficeID", SqlDbType.Int)
            oParams(0).Value = OfficeID
            oParams(1) = New SqlParameter("@ProjectFilter", SqlDbType.Bit)
            oParams(1).Value = ProjectFilter
            oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_ClientList", oParams)
            ' Only the first node read is returned, as outer XML. An empty result returns Nothing
            ' rather than an empty string.
            If oReader.Read Then
                Return oReader.ReadOuterXml
            Else : Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            CloseConnection()
        End Try
    End Function
    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    ''' Gets Client Types
    ''' </summary>  
    ''' <returns>Collection of ClientTypeEntity</returns>
    ''' <remarks>
    ''' </remarks>
    ''' 4/4/2007	Created
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function GetClientTypeEntity() As ClientTypeEntityList
        Dim oReader As XmlReader = Nothing
        Dim ser As XmlSerializer = Nothing
        Try
            ' Nothing is passed because the procedure takes no parameters.
            oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_zClientEntityListGet", Nothing)
            ser = New XmlSerializer(GetType(ClientTypeEntityList))
            Return CType(ser.Deserialize(oReader), ClientTypeEntityList)
        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            CloseConnection()
        End Try
    End Function

#Region "Country List"
    Public Function GetCountryList() As MELRILIX.Document.Entity.Client.CountryList
        Dim oReader As XmlReader = Nothing
        Dim ser As XmlSerializer = Nothing
        Try
            oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_zCountryListGet", Nothing)
            ser = New XmlSerializer(GetType(MELRILIX.Document.Entity.Client.CountryList))
            Return CType(ser.Deserialize(oReader), MELRILIX.Document.Entity.Client.CountryList)
        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            CloseConnection()
        End Try
    End Function
#End Region
#Region "State/Province List"
    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    ''' Gets State Province List
    ''' </summary>
    ''' <param name="CountryKey">defined Country Key</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function GetStateProvinceList(ByVal CountryKey As String) As MELRILIX.Document.Entity.Client.StateList
        Dim oReader As XmlReader = Nothing
        Dim ser As XmlSerializer = Nothing
        Dim oParams(0) As SqlParameter
        Try
            oParams(0) = New SqlParameter("@country", SqlDbType.Char)
            oParams(0).Value = CountryKey
            oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_zStateProvinceListGet", oParams)
            ser = New XmlSerializer(GetType(MELRILIX.Document.Entity.Client.StateList))
            Return CType(ser.Deserialize(oReader), MELRILIX.Document.Entity.Client.StateList)
        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            CloseConnection()
        End Try
    End Function
#End Region

    ''' -----------------------------------------------------------------------------
    '''<summary>
    '''	Checks if Client ID Exists
    ''' </summary>
    ''' <param name="ClientID"> the client Id </param>
    ''' <param name="ClientGUIDString"> the client GUID</param>
    ''' <returns> True or False </returns> 
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function ClientIDExists(ByVal ClientID As String, ByVal ClientGUIDString As String, ByVal accountID As Integer) As Boolean
        Dim oParams(2) As SqlParameter
        oParams(0) = New SqlParameter("@clientID", SqlDbType.Char, 12)
        oParams(0).Value = ClientID
        oParams(1) = New SqlParameter("@clientGUID", SqlDbType.UniqueIdentifier)
        ' Only Nothing is mapped to the default Guid, so the parameter always carries a value
        ' rather than DBNull. An empty or malformed string still throws FormatException.
        If IsNothing(ClientGUIDString) Then
            oParams(1).Value = New Guid()
        Else
            oParams(1).Value = New Guid(ClientGUIDString)
        End If
        oParams(2) = New SqlParameter("@accountID", SqlDbType.Int)
        oParams(2).Value = accountID
        ' If the scalar call yields Nothing, CType gives False. Any other result must be
        ' convertible to Boolean.
        Return CType(ExecuteScalarData("spDOC_ClientIDExists", CommandType.StoredProcedure, oParams), Boolean)
    End Function

    ''' -----------------------------------------------------------------------------
    '''<summary>
    ''' Add adds a New Client
    ''' </summary>
    ''' <param name="ClientData">The Client Data</param>
    ''' <param name="ClientDocumentData">The Client Document Data</param>
    ''' <param name="UserId">User Id </param> 
    ''' <param name="CaseWare">Caseware mapping flag</param> 
    ''' <returns>The New Client GUID string </returns> 
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function Add(ByVal ClientData As ClientEntity, ByVal ClientDocumentData As ClientDocumentEntity, ByVal UserId As String, ByVal CaseWare As Boolean) As String
        Dim bSuccess As Boolean
        ' The client XML is built before the service is created, so a serialization error throws
        ' before any remote call.
        Dim ClientXML As String = BuildClientXML(ClientData)
        ClientService = New com.melrilix.data.ClientServices
        Dim newClientResXml As String
        newClientResXml = AddClient(UserId, ClientXML, bSuccess)
        ' Client insert, document-record insert and CCDB2 insert are separate calls in this order.
        ' If a later step throws, the earlier ones are not undone by this method. The GUID must be
        ' known before the second and third steps.
        If bSuccess = True Then
            ' The new GUID is taken from the insert result by position, 36 characters starting at
            ' offset 21, so the result must be at least 57 characters long and hold the GUID text
            ' exactly there. Any change to the leading markup of that result moves or breaks the
            ' slice.
            Dim NewClientGUID As String = newClientResXml.Substring(21, 36)
            'gets the GUID from the newly created client
            'This link is similar to the link done from the Client Tree
            AddClientDocument(NewClientGUID, ClientDocumentData, CaseWare, ClientData.commonInfo.Name1.Trim, ClientData.commonInfo.id.NewId, UserId)
            'Insert MELRILIX client ID into GfxCCDB2 by calling spDOC_ClientCCDB2_Insert
            AddClientInformationToCCDB2(NewClientGUID)
            Return NewClientGUID
        Else
            ' On failure the service's result text becomes the exception message, and no document
            ' record is written.
            Throw New Exception(newClientResXml)
        End If
    End Function

    ''' -----------------------------------------------------------------------------
    '''<summary>
    ''' Add adds a New Client
    ''' </summary> 
    ''' <param name="ClientXML">The Client XML</param>
    ''' <param name="UserId"> UserId</param>
    ''' <returns>The New Client New XML</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function AddClient(ByVal UserId As String, ByVal ClientXML As String, ByRef bSuccess As Boolean) As String
        Dim oParams(1) As SqlParameter
        bSuccess = False

        oParams(0) = New SqlParameter("@XMLInput", SqlDbType.Text)
        oParams(0).Value = ClientXML

        oParams(1) = New SqlParameter("@LoginUserID", SqlDbType.VarChar)
        oParams(1).Value = UserId

        Return ExecuteStoredProcXmlPfx(Connection.ConnectionString, "spcmn_clientInsert", oParams, bSuccess)
    End Function

    ''' <summary>
    ''' This opens its own connection from the string, separate from the Connection used elsewhere,
    ''' and closes it in Finally. Open is outside the Try, so a failed Open throws with nothing to
    ''' close.
    ''' </summary>
    Protected Function ExecuteStoredProcXmlPfx(ByVal connectionString As String, ByVal spName As String, ByVal parms() As SqlParameter, Optional ByRef bSuccess As Boolean = False) As String

        Dim returnValue As String = ""
        Dim connection As New SqlConnection(connectionString)

        connection.Open()
        Try
            'Use base class' ExecuteReader method
            Dim reader As SqlDataReader = ExecuteReader(connection, spName, parms)

            'Filter out invalid XML characters
            returnValue = FilterXmlChars(ConcatReader(reader))

            ' If ExecuteReader or the read throws, this line is skipped. Closing the connection in
            ' Finally then ends the reader.
            reader.Close()

            ' bSuccess is only ever set to True here, never to False. A caller must reset it
            ' before the call, as AddClient does, or a stale True survives an error result.
            If Not IsErrorXml(returnValue) Then
                bSuccess = True
            End If

            Return returnValue

        Catch ex As Exception
            Throw ex
        Finally
            If Not connection.State = ConnectionState.Closed Then
                connection.Close()
            End If
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    '''<summary>
    ''' This function adds a new Client Document 
    ''' </summary> 
    ''' <param name="ClientGUID">the Client GUID</param>
    ''' <param name="ClientDocumentData">Client Document Data</param>
    ''' <param name="CaseWare">CW Mapping flag</param>
    ''' <param name="UserID">User ID </param> 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history> 
    ''' -----------------------------------------------------------------------------
    Private Sub AddClientDocument(ByVal ClientGUID As String, ByVal ClientDocumentData As ClientDocumentEntity, ByVal CaseWare As Boolean, ByVal ClientName As String, ByVal ClientID As String, ByVal UserID As String)
        Dim ClientDocumentXML As String
        Dim oParams(1) As SqlParameter

        ' Substring(Length - 1) reads the last character. An empty path gives a start index of -1
        ' and throws, and a null path throws too, so DocumentPath must be non-empty. For example,
        ' "X:\Docs\" and "X:\Docs" both become "X:\Docs\" followed by the GUID.
        If (ClientDocumentData.DocumentPath.Substring(ClientDocumentData.DocumentPath.Length - 1) = "\") Then
            ' This changes the caller's entity. Passing the same entity to Add a second time
            ' appends a second GUID.
            ClientDocumentData.DocumentPath += ClientGUID
        Else
            ClientDocumentData.DocumentPath += "\" + ClientGUID
        End If

        ' The unmanaged path is extended, and so must be non-empty, only when CaseWare is True.
        ' For example, name "Smith" and ID "1001" add "Smith - 1001". When CaseWare is False,
        ' UnmanagedPath is sent as given.
        If CaseWare = True Then
            If (ClientDocumentData.UnmanagedPath.Substring(ClientDocumentData.UnmanagedPath.Length - 1) = "\") Then
                ClientDocumentData.UnmanagedPath += ClientName + " - " + ClientID
            Else
                ClientDocumentData.UnmanagedPath += "\" + ClientName + " - " + ClientID
            End If
        End If
        ClientDocumentXML = BuildDocumentClientXML(ClientGUID, ClientDocumentData)
        oParams(0) = New SqlParameter("@XmlInput", SqlDbType.Text)
        oParams(0).Value = ClientDocumentXML

        oParams(1) = New SqlParameter("@UserID", SqlDbType.VarChar, 64)
        oParams(1).Value = UserID
        ' An error result interrupts Add as an exception from this call does, with the result
        ' text as the message, as for the client insert.
        Dim bSuccess As Boolean
        Dim result As String = ExecuteStoredProcXmlPfx(Connection.ConnectionString, "spDOC_DocumentClientInsert", oParams, bSuccess)
        If Not bSuccess Then
            Throw New Exception(result)
        End If
    End Sub

    ''' <summary>
    ''' Inserts Client information to GfDocRes/GfxCCDB
    ''' </summary>
    ''' <param name="ClientGUIDString"></param>
    ''' <remarks>By calling spDOC_ClientCCDB2_Insert </remarks>
    Private Sub AddClientInformationToCCDB2(ByVal ClientGUIDString As String)
        Dim oParams(0) As SqlParameter
        Dim clientGUID As Guid = New Guid(ClientGUIDString)
        oParams(0) = New SqlParameter("@ClientGUID", SqlDbType.UniqueIdentifier)
        oParams(0).Value = clientGUID

        ' Unlike the other calls, this one passes the Connection object rather than its connection
        ' string.
        ExecuteNonQuery(Connection, "spDOC_ClientCCDB2_Insert", oParams)
    End Sub

    ''' -----------------------------------------------------------------------------
    '''<summary>
    ''' This function build an XML string for a “New Client”
    ''' </summary>
    ''' <param name="ClientData">The Client Data</param>
    ''' <returns>The New Client XML String </returns> 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    ''' ----------------------------------------------------------------------------- 
    Private Function BuildClientXML(ByVal ClientData As ClientEntity) As String
        Dim ser As XmlSerializer = Nothing
        Dim stream As MemoryStream = Nothing
        Dim reader As XmlTextReader = Nothing
        ser = New XmlSerializer(GetType(ClientEntity))
        stream = New MemoryStream
        ser.Serialize(stream, ClientData)
        stream.Position = 0
        reader = New XmlTextReader(stream)
        ' MoveToContent skips the XML declaration, so ReadOuterXml returns only the root element
        ' and its content. The procedures receive the entity XML without a declaration line.
        reader.MoveToContent()
        BuildClientXML = reader.ReadOuterXml
        reader.Close()
    End Function

    ''' -----------------------------------------------------------------------------
    '''<summary>
    ''' This function build an XML string for a “New Document Client”
    ''' </summary>
    ''' <param name="ClientGUID"> the Client GUID</param>
    ''' <param name="DocumentClientData">The New Document Client Data</param>
    ''' <returns>The New Document Client XML String </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' ----------------------------------------------------------------------------- 
    Private Function BuildDocumentClientXML(ByVal ClientGUID As String, ByVal DocumentClientData As ClientDocumentEntity) As String
        Dim ser As XmlSerializer = Nothing
        Dim stream As MemoryStream = Nothing
        Dim reader As XmlTextReader = Nothing
        ' A non-null GUID is stamped on the entity, its Memo, every UDF value and every client ID
        ' entry before serializing. For that path Memo, udfList and MELRILIXClientIDList must not
        ' be Nothing. This also changes the caller's objects.
        If Not IsNothing(ClientGUID) Then
            DocumentClientData.ClientGUID = ClientGUID
            DocumentClientData.Memo.ClientGUID = ClientGUID
            For Each udf As MELRILIX.Document.Entity.Client.UDFValueEntity In DocumentClientData.udfList
                udf.ClientGUID = ClientGUID
            Next
            For Each CID As MELRILIX.Document.Entity.Client.MELRILIXClientIDEntity In DocumentClientData.MELRILIXClientIDList
                CID.ClientGUID = ClientGUID
            Next
        End If
        ser = New XmlSerializer(GetType(ClientDocumentEntity))
        stream = New MemoryStream
        ser.Serialize(stream, DocumentClientData)
        stream.Position = 0
        reader = New XmlTextReader(stream)
        ' This produces the same shape as BuildClientXML: root element only, no declaration.
        reader.MoveToContent()
        BuildDocumentClientXML = reader.ReadOuterXml
        reader.Close()
    End Function

    ''' -----------------------------------------------------------------------------
    '''<summary> 
    ''' Update Updates a Client information
    ''' </summary>
    ''' <param name="ClientData">The Client Data</param>
    ''' <param name="ClientDocumentData">Client Document Data</param>
    ''' <param name="UserId"> the UserID </param> 
    ''' <returns>The Result String</returns>
    ''' <remarks> 
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function Update(ByVal ClientData As ClientEntity, ByVal ClientDocumentData As ClientDocumentEntity, ByVal UserId As String) As String

        Dim oParams(0) As SqlParameter
        Dim bSuccess As Boolean
        Try
            Dim ClientXML As String = BuildClientXML(ClientData)
            ClientService = New com.melrilix.data.ClientServices
            Dim resultXML As String
            ' The document record is updated only when the service reports success. Otherwise the
            ' service's result text becomes the exception message and the document record is left
            ' as it was.
            resultXML = ClientService.UpdateClientXml(UserId, ClientXML, bSuccess)
            If bSuccess = True Then
                UpdateClientDocument(ClientDocumentData, UserId)
                Update = resultXML
            Else
                Throw New Exception(resultXML)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(ClientService) Then
                ClientService = Nothing
            End If
            If Not IsNothing(oParams) Then
                oParams = Nothing
            End If
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    '''<summary>
    '''This function updates a Client Document
    ''' </summary> 
    ''' <param name="ClientDocumentData">Client Document Data</param>
    ''' <param name="UserID">User ID </param> 
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    ''' ----------------------------------------------------------------------------- 
    Private Sub UpdateClientDocument(ByVal ClientDocumentData As ClientDocumentEntity, ByVal UserID As String)
        Dim DocumentClientXML As String
        Dim oParams(1) As SqlParameter
        ' Nothing skips the stamping, so the GUIDs already held by ClientDocumentData are sent
        ' unchanged and must be set by the caller.
        DocumentClientXML = BuildDocumentClientXML(Nothing, ClientDocumentData)
        oParams(0) = New SqlParameter("@XmlInput", SqlDbType.Text)
        oParams(0).Value = DocumentClientXML
        oParams(1) = New SqlParameter("@UserID", SqlDbType.VarChar, 64)
        oParams(1).Value = UserID
        ExecuteStoredProcXml(Connection.ConnectionString, "spDOC_DocumentClientUpdate", oParams)
    End Sub

    ''' <summary>
    ''' Deletes the client information from GfxCCDB
    ''' </summary>
    ''' <param name="ClientGUIDString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DeleteDocumentClient(ByVal ClientGUIDString As String) As Boolean
        ' This returns True whenever the procedure call completes. A failure surfaces as an
        ' exception, not as False.
        Dim oParams(0) As SqlParameter
        oParams(0) = New SqlParameter("@clientGUID", SqlDbType.UniqueIdentifier)
        Dim clientGUID As New Guid(ClientGUIDString)
        oParams(0).Value = clientGUID
        ExecuteNonQuery(Connection.ConnectionString, "spDOC_DocumentClientDelete", oParams)
        Return True
    End Function

    ''' -----------------------------------------------------------------------------
    '''<summary> 
    ''' Delete deletes the document client information
    ''' </summary>
    ''' <param name="ClientGUID">the Client GUID</param>
    ''' <param name="UserID">the User ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------- 
    Public Function Delete(ByVal ClientGUID As String, ByVal UserID As String) As Boolean

        Return DeleteDocumentClient(ClientGUID)
    End Function

    Public Sub AddClientDirectory(ByVal ClientFolderData As ClientFolderEntity)
        Dim oParams(0) As SqlParameter
        Dim clientDirXML As String

        ' The folder entity is sent as the procedure's XML input, and no result is read.
        clientDirXML = SerializeAsString(ClientFolderData, GetType(ClientFolderEntity))

        oParams(0) = New SqlParameter("@xmlInput", SqlDbType.Text)
        oParams(0).Value = clientDirXML
        ExecuteNonQuery(Connection.ConnectionString, "spDOC_Client_DirInsert", oParams)
    End Sub

    ''' <summary>
    ''' This is the general form of the serialize-to-string pattern. entityData must be of
    ''' entityType, or Serialize throws InvalidOperationException. It returns the root element only,
    ''' without a declaration.
    ''' </summary>
    Private Function SerializeAsString(ByVal entityData As Object, ByVal entityType As System.Type) As String
        Dim ser As New XmlSerializer(entityType)
        Dim stream As New MemoryStream
        ser.Serialize(stream, entityData)
        stream.Position = 0
        Dim reader As New XmlTextReader(stream)
        reader.MoveToContent()
        SerializeAsString = reader.ReadOuterXml
        reader.Close()
    End Function

    ''' <summary>
    ''' This function returns the available MELRILIX Client IDs for a given ClientGUID
    ''' </summary>
    ''' <param name="clientGUID"></param>
    ''' <param name="taxType"></param>
    ''' <param name="userID"></param>
    ''' <returns></returns>
    ''' <remarks>This does not enforce Taxtypes for Write-code and Reportcode</remarks>
    Public Function GetMELRILIXClientIDList(ByVal clientGUID As String, ByVal taxType As String, ByVal userID As String) As MELRILIXClientIDEntityList
        Dim oReader As XmlReader = Nothing
        Dim ser As XmlSerializer = Nothing
        Dim oParams(1) As SqlParameter
        Try
            oParams(0) = New SqlParameter("@clientGUID", SqlDbType.UniqueIdentifier)
            oParams(0).Value = New System.Guid(clientGUID)
            oParams(1) = New SqlParameter("@taxType", SqlDbType.VarChar, 3)
            ' A missing tax type goes to the procedure as "" rather than NULL. The parameter holds
            ' at most 3 characters.
            If taxType Is Nothing Then
                taxType = ""
            End If
            oParams(1).Value = taxType
            oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_MELRILIXClientIDlistGet", oParams)
            ser = New XmlSerializer(GetType(MELRILIXClientIDEntityList))
            Return CType(ser.Deserialize(oReader), MELRILIXClientIDEntityList)
        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            CloseConnection()
        End Try
    End Function

    ''' ---------------------------------------
    ''' <summary>
    ''' This function determines if a MELRILIX Client ID exists amoung n number of clients in a given account
    ''' </summary>
    ''' <param name="MELRILIXClientIDList"></param>
    ''' <param name="accountID"></param>
    ''' <param name="userID"></param>
    ''' <returns>MELRILIXClientIDList with the Client GUIDs that have the Client ID</returns>
    ''' <remarks></remarks>
    Public Function MELRILIXClientIDExists(ByVal MELRILIXClientIDList As MELRILIXClientIDEntityList, ByVal accountID As Integer, ByVal userID As String) As MELRILIXClientIDEntityList
        Dim oReader As XmlReader = Nothing
        Dim ser As XmlSerializer = Nothing
        Dim oParams(1) As SqlParameter
        Try
            ' The list is serialized by the same root-only pattern before it is sent as @XmlInput.
            Dim strXmlInput As String = BuildMELRILIXClientIDXML(MELRILIXClientIDList)
            oParams(0) = New SqlParameter("@XmlInput", SqlDbType.Text)
            oParams(0).Value = strXmlInput
            oParams(1) = New SqlParameter("@accountID", SqlDbType.Int)
            oParams(1).Value = accountID
            oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_MELRILIXClientIDExists", oParams)
            ser = New XmlSerializer(GetType(MELRILIXClientIDEntityList))
            ' Reassigning the ByVal parameter does not change the caller's variable. The answer is
            ' only the returned list, which is deserialized fresh from the procedure result.
            MELRILIXClientIDList = CType(ser.Deserialize(oReader), MELRILIXClientIDEntityList)
            Return MELRILIXClientIDList

        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            CloseConnection()
        End Try
    End Function

    Private Function BuildMELRILIXClientIDXML(ByVal MELRILIXClientIDList As MELRILIXClientIDEntityList) As String
        Dim ser As XmlSerializer = Nothing
        Dim stream As MemoryStream = Nothing
        Dim reader As XmlTextReader = Nothing
        ser = New XmlSerializer(GetType(MELRILIXClientIDEntityList))
        stream = New MemoryStream
        ser.Serialize(stream, MELRILIXClientIDList)
        stream.Position = 0
        reader = New XmlTextReader(stream)
        reader.MoveToContent()
        BuildMELRILIXClientIDXML = reader.ReadOuterXml
        reader.Close()
    End Function

    ''' -----------------------------------------------------------------------------
    '''<summary>
    ''' Gets the list of Clients as per the given account and Office ID Based on Client Name Search Criteria.
    ''' </summary>
    ''' <param name="accountID">An account ID.</param>
    ''' <param name="organizationCode">organization Code Number</param>
    ''' <param name="officeID">An Office ID.</param>
    ''' <param name="clientNameSearch">A string to search.</param>
    ''' <param name="searchtype">Searchtype either Begins with or Contains</param>
    ''' <returns>ClientDocumentEntityList</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function GetClientGroupList(ByVal accountID As Integer, ByVal organizationCode As String, ByVal officeID As Integer, ByVal clientNameSearch As String, ByVal searchtype As String) As ClientDocumentEntityList
        Dim oReader As XmlReader = Nothing
        Dim ser As XmlSerializer = Nothing
        Dim oParams(4) As SqlParameter
        Try
            oParams(0) = New SqlParameter("@accountId", SqlDbType.Int)
            oParams(0).Value = accountID
            oParams(1) = New SqlParameter("@organizationCode", SqlDbType.VarChar, 15)
            oParams(1).Value = organizationCode
            oParams(2) = New SqlParameter("@officeID", SqlDbType.Int)
            oParams(2).Value = officeID
            oParams(3) = New SqlParameter("@clientNameSearch", SqlDbType.VarChar, 45)
            oParams(3).Value = clientNameSearch
            ' Null or empty search text is sent as NULL rather than "". Non-empty text is limited
            ' to 45 characters.
            If clientNameSearch Is Nothing OrElse clientNameSearch = "" Then
                oParams(3).Value = DBNull.Value
            End If
            oParams(4) = New SqlParameter("@searchtype", SqlDbType.VarChar, 10)
            oParams(4).Value = searchtype
            oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_CLientListGroupGet", oParams)
            ser = New XmlSerializer(GetType(ClientDocumentEntityList))
            Return CType(ser.Deserialize(oReader), ClientDocumentEntityList)
        Catch ex As Exception
            Throw ex
        Finally
            If Not oReader Is Nothing Then
                oReader.Close()
            End If
            CloseConnection()
        End Try
    End Function
    ''' --------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a list of client information corresponding to given office id as string of xml
    ''' </summary>
    ''' <param name="officeId">An Office ID.</param>
    ''' <param name="lastUpdatedDateTime">latest datetime for which last updated record is to be retrieved</param>
    ''' <returns>a list of client information as string of xml</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 03-May-2011		Added
    ''' </history>
    ''' --------------------------------------------------------------------------------------------
    Public Function GetClientListByLastUpdatedDate(ByVal officeId As Integer, ByVal lastUpdatedDateTime As System.DateTime) As System.Text.StringBuilder
        Dim clients As System.Text.StringBuilder
        Dim reader As SqlDataReader = Nothing
        Try
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@officeId", SqlDbType.Int)
            params(0).Value = officeId

            ' smalldatetime keeps whole minutes, so the seconds in lastUpdatedDateTime are rounded
            ' away. Dates outside its range fail.
            params(1) = New SqlParameter("@lastUpdateDate", SqlDbType.SmallDateTime)
            params(1).Value = lastUpdatedDateTime
            clients = New System.Text.StringBuilder
            reader = ExecuteReader(Connection, "spDOC_ClientListGetByLastUpdatedDate", params)
            ' Using disposes the reader even when an exception is thrown. CloseConnection then
            ' runs in Finally.
            Using reader
                While reader.Read
                    ' Column 0 of each row is appended with no separator, so several rows give
                    ' their text end to end, with no common root. A NULL in column 0 makes
                    ' GetString throw. No rows gives an empty builder.
                    clients.Append(reader.GetString(0))
                End While
            End Using
        Catch
            Throw
        Finally
            CloseConnection()
        End Try
        ' This line is reached only without an exception, because the Catch rethrows.
        Return clients
    End Function
End Class
