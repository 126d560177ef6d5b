' Persists client groups through stored procedures. Add and Update pass the whole entity through
' BuildClientGroupXML, which turns it into one XML string sent as the single @XmlInput text
' parameter. Delete and the lookups send typed scalar parameters instead. Each read overload runs
' an XML-returning procedure through ExecuteXmlReaderPfx and deserializes that reader straight
' into a ClientGroupList or a ClientGroupEntity. It then closes the reader and calls
' CloseConnection in a Finally block. ClientGroupNameExists takes its answer from an output
' parameter rather than from a result set.
Imports MELRILIX.Document.PfxBaseServices
Imports MELRILIX.Document.Entity.Client
Imports System.EnterpriseServices
Imports com.melrilix.data

Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' TransactionOption.Supported lets COM+ enlist these calls in a caller's transaction when one
''' exists and run without one otherwise.
''' </summary>
<Transaction(TransactionOption.Supported)> _
Public Class ClientGroupDALC
    Inherits PfxBaseService
    Implements IDisposable


    Private ClientService As com.melrilix.data.ClientServices

#Region " IDisposable Support "
    ''' <summary>
    ''' Public disposal calls the overridable hook with disposing True and then suppresses
    ''' finalization. Subclasses add cleanup by overriding that hook, which does nothing in this
    ''' class.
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
    ''' Adds a client group.
    ''' </summary>
    ''' <param name="ClientGroupData">Client group entity</param>
    ''' <returns>The GUID of the new client group.</returns>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function Add(ByVal ClientGroupData As ClientGroupEntity, ByVal UserId As String) As String

        ' The XML goes out as SqlDbType.Text with no declared size, so its length is not capped by
        ' the parameter. The string ExecuteStoredProcXml returns is handed back to the caller
        ' unchanged.
        Dim Params(0) As SqlParameter
        Dim ClientGroupXML As String
        ClientGroupXML = BuildClientGroupXML(ClientGroupData)
        Params(0) = New SqlParameter("@XmlInput", SqlDbType.Text)
        Params(0).Value = ClientGroupXML
        Return ExecuteStoredProcXml(Connection.ConnectionString, "spDOC_ClientGroupInsert", Params)

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Serialize the ClientData Object to an XML String.
    ''' </summary>
    ''' <param name="ClientGroupData">ClientGroup Entity</param>
    ''' <returns>a String Containing the ClientGroup Entity serialized as XML</returns>
    ''' -----------------------------------------------------------------------------
    Private Function BuildClientGroupXML(ByVal ClientGroupData As MELRILIX.Document.Entity.Client.ClientGroupEntity) As String
        Dim xmls As XmlSerializer = Nothing
        Dim stream As MemoryStream = Nothing
        Dim XmlTextRdr As XmlTextReader = Nothing
        Dim ClientGroupDataXML As String

        ' The serializer is built for ClientGroupEntity and writes into an in-memory stream rather
        ' than a file.
        xmls = New XmlSerializer(GetType(MELRILIX.Document.Entity.Client.ClientGroupEntity))
        stream = New MemoryStream
        xmls.Serialize(stream, ClientGroupData)
        ' Rewinding is required because after Serialize the stream sits at its end, and a reader
        ' created there would find no content.
        stream.Position = 0
        XmlTextRdr = New XmlTextReader(stream)
        ' MoveToContent skips the XML declaration, whitespace and any leading comments or
        ' processing instructions. ReadOuterXml then returns just the root element and its
        ' children, which is the text the procedures receive.
        XmlTextRdr.MoveToContent()
        ClientGroupDataXML = XmlTextRdr.ReadOuterXml
        ' Closing a reader built on a stream also closes that MemoryStream.
        XmlTextRdr.Close()
        Return ClientGroupDataXML
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Updates a client group.
    ''' </summary>
    ''' <param name="ClientGroupData">Client group entity</param>
    ''' -----------------------------------------------------------------------------
    Public Overloads Sub Update(ByVal ClientGroupData As ClientGroupEntity, ByVal UserId As String)
        Dim Params(0) As SqlParameter
        Dim ClientGroupXML As String
        ' This uses the same serialization as Add, but whatever ExecuteStoredProcXml returns is
        ' discarded here.
        ClientGroupXML = BuildClientGroupXML(ClientGroupData)
        Params(0) = New SqlParameter("@XmlInput", SqlDbType.Text)
        Params(0).Value = ClientGroupXML

        ExecuteStoredProcXml(Connection.ConnectionString, "spDOC_ClientGroupUpdate", Params)


    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes a client group.
    ''' </summary>
    ''' <param name="ClientGroupGUIDString">Client Group GUID</param>
    ''' -----------------------------------------------------------------------------
    Public Overloads Sub Delete(ByVal ClientGroupGUIDString As String, ByVal UserId As String)
        Dim Params(0) As SqlParameter
        Dim ClientGroupGUID As System.Guid
        Params(0) = New SqlParameter("@clientGroupGUID", SqlDbType.UniqueIdentifier)
        ' The GUID string is parsed before any database call. A malformed string raises
        ' FormatException and Nothing raises ArgumentNullException, so no delete is attempted in
        ' either case.
        ClientGroupGUID = New System.Guid(ClientGroupGUIDString)
        Params(0).Value = ClientGroupGUID
        ExecuteNonQuery(Connection.ConnectionString, "spDOC_ClientGroupDelete", Params)


    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to get list of group 
    ''' </summary>
    ''' <param name="OrganizationCode">Organization code</param>
    ''' <param name="OfficeId">Office Id</param>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function GetClientGroupList(ByVal OrganizationCode As String, ByVal OfficeId As Integer, ByVal UserId As String) As ClientGroupList

        ' The reader and serializer start as Nothing so the Finally block can tell whether each
        ' was ever created.
        Dim XmlRdr As XmlReader = Nothing
        Dim xmls As XmlSerializer = Nothing
        Dim params(1) As SqlParameter


        Try
            ' No size is declared for this VarChar, so SqlClient sizes the parameter from the
            ' length of the value.
            params(0) = New SqlParameter("@organizationCode", SqlDbType.VarChar)
            params(0).Value = OrganizationCode
            params(1) = New SqlParameter("@officeId", SqlDbType.Int)
            params(1).Value = OfficeId


            XmlRdr = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_ClientGroupListGet", params)

            xmls = New XmlSerializer(GetType(ClientGroupList))
            ' Deserialize consumes the reader fully before the Finally block runs, so closing the
            ' reader and connection afterwards does not cut the read short. An exception from the
            ' procedure or from deserialization is rethrown only after the same cleanup.
            Return CType(xmls.Deserialize(XmlRdr), ClientGroupList)
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(params) Then
                params = Nothing
            End If
            If Not IsNothing(xmls) Then
                xmls = Nothing
            End If
            If XmlRdr IsNot Nothing Then
                XmlRdr.Close()
            End If
            ' CloseConnection runs on both the success path and the failure path, always after the
            ' reader has been closed.
            CloseConnection()
        End Try

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to get list of group 
    ''' </summary>
    ''' <param name="AccountId">Account Id</param>
    ''' <remarks>none.</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function GetClientGroupList(ByVal AccountId As Integer, ByVal UserId As String) As ClientGroupList

        Dim XmlRdr As XmlReader = Nothing
        Dim xmls As XmlSerializer = Nothing
        Dim params(0) As SqlParameter


        Try
            params(0) = New SqlParameter("@accountId", SqlDbType.Int)
            params(0).Value = AccountId


            ' This follows the same read and cleanup pattern as the organization and office
            ' overload, but keyed by the account alone.
            XmlRdr = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_ClientGroupListByAccountIdGet", params)

            xmls = New XmlSerializer(GetType(ClientGroupList))
            Return CType(xmls.Deserialize(XmlRdr), ClientGroupList)
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(params) Then
                params = Nothing
            End If
            If Not IsNothing(xmls) Then
                xmls = Nothing
            End If
            If XmlRdr IsNot Nothing Then
                XmlRdr.Close()
            End If
            CloseConnection()
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to get list of Client Group based on AccountID and Group Name
    ''' </summary>
    ''' <param name="AccountId">Account Id</param>
    ''' <param name="GroupName">AccountId GroupName</param>
    ''' <returns>Set of Client Group record if any or Null value.</returns>
    ''' <remarks>none.</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function GetClientGroupList(ByVal AccountId As Integer, _
                                                ByVal GroupName As String, _
                                                ByVal SearchType As SearchTypes, _
                                                ByVal UserId As String) As ClientGroupList

        Dim XmlRdr As XmlReader = Nothing
        Dim xmls As XmlSerializer = Nothing
        Dim params(2) As SqlParameter


        Try
            params(0) = New SqlParameter("@AccountId", SqlDbType.Int)
            params(0).Value = AccountId
            ' @GroupName is declared Char without a size, so SqlClient derives the parameter size
            ' from the length of the name passed in.
            params(1) = New SqlParameter("@GroupName", SqlDbType.Char)
            params(1).Value = GroupName
            params(2) = New SqlParameter("@SearchType", SqlDbType.Char)
            params(2).Value = SearchType


            XmlRdr = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_ClientGroupListGetByName", params)

            xmls = New XmlSerializer(GetType(ClientGroupList))
            Return CType(xmls.Deserialize(XmlRdr), ClientGroupList)
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(params) Then
                params = Nothing
            End If
            If Not IsNothing(xmls) Then
                xmls = Nothing
            End If
            If XmlRdr IsNot Nothing Then
                XmlRdr.Close()
            End If
            CloseConnection()
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to get perticular group detail from Group GUID.
    ''' </summary>
    ''' <param name="ClientGroupGUIDString">Client Group GUID</param>
    ''' <returns>Client Group Object.</returns>
    ''' <remarks>none.</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function GetClientGroup(ByVal ClientGroupGUIDString As String, ByVal AccountId As Integer, ByVal UserID As String) As ClientGroupEntity

        Dim XmlRdr As XmlReader = Nothing
        Dim xmls As XmlSerializer = Nothing
        Dim params(1) As SqlParameter
        Dim clientGroupGUID As System.Guid

        Try
            ' Parsing happens inside the Try, so a malformed GUID string still reaches Finally. At
            ' that point XmlRdr is still Nothing, so only CloseConnection does any work.
            clientGroupGUID = New System.Guid(ClientGroupGUIDString)
            params(0) = New SqlParameter("@clientGroupGUID", SqlDbType.UniqueIdentifier)
            params(0).Value = clientGroupGUID
            ' The account id travels with the group GUID, so the lookup is keyed by both values.
            params(1) = New SqlParameter("@accountId", SqlDbType.Int)
            params(1).Value = AccountId

            XmlRdr = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_ClientGroupGet", params)

            xmls = New XmlSerializer(GetType(ClientGroupEntity))
            ' The returned XML must have ClientGroupEntity's root element, because this
            ' deserializes a single entity rather than a list. Any other root makes Deserialize
            ' throw InvalidOperationException.
            Return CType(xmls.Deserialize(XmlRdr), ClientGroupEntity)
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(clientGroupGUID) Then
                clientGroupGUID = Nothing
            End If
            If Not IsNothing(params) Then
                params = Nothing
            End If
            If Not IsNothing(xmls) Then
                xmls = Nothing
            End If
            If XmlRdr IsNot Nothing Then
                XmlRdr.Close()
            End If
            CloseConnection()
        End Try

    End Function

    ''' <summary>
    ''' Checks if the client group name already exists for the specified account
    ''' </summary>
    ''' <param name="GroupName">name to be check for existence</param>
    ''' <param name="GroupGUID">client group ID of an existing client group, or null for a new client group</param>
    ''' <param name="accountID">account ID</param>
    Public Overloads Function ClientGroupNameExists(ByVal GroupName As String, ByVal GroupGUID As String, ByVal accountID As Integer) As Boolean

        ' The array holds four parameters: the name, the group GUID, the @Exists output bit and
        ' the account.
        Dim [paramArray](3) As SqlParameter
        [paramArray](0) = New SqlParameter("@GroupName", SqlDbType.Char)
        [paramArray](0).Value = GroupName
        [paramArray](1) = New SqlParameter("@GroupGUID", SqlDbType.UniqueIdentifier)

        ' A Nothing GroupGUID is converted to the Guid type's default value, so @GroupGUID always
        ' carries a Guid rather than DBNull. Any other string must parse as a Guid, or the
        ' constructor throws before the procedure runs.
        If IsNothing(GroupGUID) Then
            [paramArray](1).Value = CType(Nothing, System.Guid)
        Else
            [paramArray](1).Value = New System.Guid(GroupGUID)

        End If

        [paramArray](2) = New SqlParameter("@Exists", SqlDbType.Bit)
        ' Because @Exists is an output parameter, its Value is filled in on this same SqlParameter
        ' object and can only be read after ExecuteNonQuery returns.
        [paramArray](2).Direction = ParameterDirection.Output
        [paramArray](3) = New SqlParameter("@accountID", SqlDbType.Int)
        [paramArray](3).Value = accountID

        ExecuteNonQuery(Connection.ConnectionString, "spDOC_ClientGroupNameExists", [paramArray])

        ' CBool maps the returned bit so that 1 gives True and 0 gives False.
        Return CBool([paramArray](2).Value)
    End Function

End Class
