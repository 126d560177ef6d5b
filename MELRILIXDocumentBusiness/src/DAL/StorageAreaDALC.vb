Imports MELRILIX.Document.Entity.Admin
Imports MELRILIX.Document.Entity.Organization

Namespace Document.DAL.Admin

    ''' <summary>
    ''' StorageAreaDALC reads and saves storage areas. Two of its read methods share one procedure
    ''' with different parameters.
    ''' </summary>
    <Transaction(TransactionOption.Supported)>
    Public Class StorageAreaDALC
        Inherits DALCBase

        ''' <summary>All storage areas; sizes in MB.</summary>
        Public Function GetStorageArea() As GlobalStorageList
            ' Passing Nothing sends no parameters to spDOC_StorageAreaGet. This is the same
            ' procedure GetStorageAreaNonAsp calls with an account and office.
            Return ReadXml(Of GlobalStorageList)("spDOC_StorageAreaGet", Nothing)
        End Function

        ''' <summary>The storage areas of an account's office; sizes in MB.</summary>
        Public Function GetStorageAreaNonAsp(ByVal accountID As Integer, ByVal officeID As Integer) As GlobalStorageList
            Return ReadXml(Of GlobalStorageList)("spDOC_StorageAreaGet", {Parameter("@AccountID", SqlDbType.Int, accountID), Parameter("@OfficeID", SqlDbType.Int, officeID)})
        End Function

        ''' <summary>Saves the usage of the entries marked Modified.</summary>
        Public Sub UpdateStorageArea(ByVal storageList As GlobalStorageList, ByVal userID As String)
            ' BuildXml uses the list's runtime type, so every entry goes into the XML with its
            ' RowState, whatever that state is. userID travels as a separate VarChar, and the
            ' affected-row count is ignored.
            ExecuteNonQuery(Connection.ConnectionString, "spDOC_StorageAreaUpdate", {Parameter("@XmlInput", SqlDbType.Text, BuildXml(storageList)), Parameter("@UserID", SqlDbType.VarChar, userID)})
        End Sub

        ''' <summary>The storage areas of a company.</summary>
        Public Function GetStorageAreaList(ByVal officeID As Integer, ByVal organizationCode As String) As StorageAreaList
            ' This uses a different procedure from the other read methods and returns the
            ' Organization namespace's StorageAreaList, not a GlobalStorageList.
            Return ReadXml(Of StorageAreaList)("spDOC_StorageAreaListGet", {Parameter("@OfficeID", SqlDbType.Int, officeID), Parameter("@OrganizationCode", SqlDbType.VarChar, organizationCode)})
        End Function

    End Class

End Namespace
