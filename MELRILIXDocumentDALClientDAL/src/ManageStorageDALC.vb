' Reads and updates document storage locations through stored procedures. GetCompanyStorageList
' deserializes the XML a procedure returns into a CompanyStorageList and closes the reader and
' connection in Finally. Each remaining method builds a fixed parameter array and runs one
' procedure through ExecuteNonQuery. InsertLogDetails and DeleteLogDetails share the client GUID
' key: the first also sends a document's GUID, name, version and an error message, while the
' second sends only the client GUID.
Imports MELRILIX.Document.PfxBaseServices
Imports MELRILIX.Document.Entity.Client
Imports System.EnterpriseServices
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization

<Transaction(TransactionOption.Supported)> _
Public Class ManageStorageDALC
    Inherits PfxBaseService

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to get list of storage path
    ''' </summary>
    ''' <returns>an CompanyStorageList.</returns>
    ''' <remarks>none.</remarks>
    ''' -----------------------------------------------------------------------------
    Public Function GetCompanyStorageList(ByVal AccountID As Integer, ByVal officeID As Integer, ByVal UserId As String) As CompanyStorageList

        Dim XmlRdr As XmlReader = Nothing
        Dim xmls As XmlSerializer = Nothing
        Dim [paramArray](1) As SqlParameter


        Try

            [paramArray](0) = New SqlParameter("@AccountID", SqlDbType.Int)
            [paramArray](0).Value = AccountID
            [paramArray](1) = New SqlParameter("@officeID", SqlDbType.Int)
            [paramArray](1).Value = officeID

            ' Account and office together select the list. The reader is closed before
            ' CloseConnection on every path, including when Deserialize throws.
            XmlRdr = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_GetCompanyStorageList", [paramArray])

            xmls = New XmlSerializer(GetType(CompanyStorageList))
            Return CType(xmls.Deserialize(XmlRdr), CompanyStorageList)
        Catch ex As Exception
            Throw ex
        Finally
            If XmlRdr IsNot Nothing Then
                XmlRdr.Close()
            End If
            CloseConnection()
        End Try

    End Function


    Public Sub InsertLogDetails(ByVal ClientGUID As System.Guid, ByVal DocumentGUID As System.Guid, ByVal ErrorMessage As String, ByVal Version As Integer, ByVal DocumentName As String)
        ' Create parameter array

        Dim pParams(4) As SqlParameter

        pParams(0) = New SqlParameter("@ClientGUID", SqlDbType.UniqueIdentifier)
        pParams(0).Value = ClientGUID

        pParams(1) = New SqlParameter("@DocumentGUID", SqlDbType.UniqueIdentifier)
        pParams(1).Value = DocumentGUID

        ' The declared sizes limit what is sent. An @ErrorMessage longer than 400 characters and a
        ' @DocumentName longer than 200 are truncated by SqlClient rather than rejected.
        pParams(2) = New SqlParameter("@ErrorMessage", SqlDbType.VarChar, 400)
        pParams(2).Value = ErrorMessage

        pParams(3) = New SqlParameter("@Version", SqlDbType.Int)
        pParams(3).Value = Version

        pParams(4) = New SqlParameter("@DocumentName", SqlDbType.VarChar, 200)
        pParams(4).Value = DocumentName

        ExecuteNonQuery(Connection.ConnectionString, "spDOC_InsertTempManageStorage", _
            pParams)


    End Sub

    Public Function UpdateNewStoragePath(ByVal ClientGUID As System.Guid, ByVal NewStoragePath As String, ByVal UserID As String) As Boolean
        ' Create parameter array

        Dim Param(1) As SqlParameter
        Param(0) = New SqlParameter("@ClientGUID", SqlDbType.UniqueIdentifier)
        Param(0).Value = ClientGUID

        ' The new path is capped at 250 characters; a longer value is truncated when sent.
        Param(1) = New SqlParameter("@NewStoragePath", SqlDbType.VarChar, 250)
        Param(1).Value = NewStoragePath

        ExecuteNonQuery(Connection.ConnectionString, "spDOC_NewStoragePathUpdate", Param)
        ' The result is True whenever ExecuteNonQuery returns without throwing, and no path in
        ' this method returns False.
        Return True
    End Function

    Public Sub UpdateCompanyStoragePath(ByVal OrganizationCode As String, ByVal officeID As Integer, ByVal NewStoragePath As String, _
                        ByVal pathSlNo As Integer, ByVal pathName As String, ByVal UserID As String)

        ' Create parameter array
        Dim Param(4) As SqlParameter

        ' The fixed widths apply when sending. OrganizationCode is cut at 15 characters, the path
        ' at 250 and the path name at 50.
        Param(0) = New SqlParameter("@OrganizationCode", SqlDbType.VarChar, 15)
        Param(0).Value = OrganizationCode

        Param(1) = New SqlParameter("@NewStoragePath", SqlDbType.VarChar, 250)
        Param(1).Value = NewStoragePath

        ' pathSlNo is sent alongside OrganizationCode and officeID, so one call is scoped by all
        ' three values.
        Param(2) = New SqlParameter("@pathSlNo", SqlDbType.Int)
        Param(2).Value = pathSlNo

        Param(3) = New SqlParameter("@pathName", SqlDbType.VarChar, 50)
        Param(3).Value = pathName

        Param(4) = New SqlParameter("@officeID", SqlDbType.Int)
        Param(4).Value = officeID

        ExecuteNonQuery(Connection.ConnectionString, "spDOC_NewCompanyStorageUpdate", Param)

    End Sub

    Public Sub DeleteLogDetails(ByVal clientGUID As System.Guid)
        ' Create parameter array
        Dim Param(0) As SqlParameter
        ' This takes the same client GUID key that InsertLogDetails sends as @ClientGUID.
        Param(0) = New SqlParameter("@ClientGUID", SqlDbType.UniqueIdentifier)
        Param(0).Value = clientGUID

        ExecuteNonQuery(Connection.ConnectionString, "spDOC_DeleteTempManageStorage", Param)

    End Sub
End Class
