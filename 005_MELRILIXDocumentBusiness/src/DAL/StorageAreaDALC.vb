Imports MELRILIX.Document.Entity.Admin
Imports MELRILIX.Document.Entity.Organization

Namespace Document.DAL.Admin

    <Transaction(TransactionOption.Supported)>
    Public Class StorageAreaDALC
        Inherits PfxBaseService

        ''' <summary>All storage areas, or those of an account's office when params is given; sizes in MB.</summary>
        Private Function GetStorageAreas(ByVal oParams As SqlParameter()) As GlobalStorageList
            Dim oReader As XmlReader = Nothing
            Try
                oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_StorageAreaGet", oParams)
                Return CType(New XmlSerializer(GetType(GlobalStorageList)).Deserialize(oReader), GlobalStorageList)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                End If
                CloseConnection()
            End Try
        End Function

        Public Function GetStorageArea() As GlobalStorageList
            Return GetStorageAreas(Nothing)
        End Function

        Public Function GetStorageAreaNonAsp(ByVal accountID As Integer, ByVal officeID As Integer) As GlobalStorageList
            Dim oParams(1) As SqlParameter
            oParams(0) = New SqlParameter("@AccountID", SqlDbType.Int)
            oParams(0).Value = accountID
            oParams(1) = New SqlParameter("@OfficeID", SqlDbType.Int)
            oParams(1).Value = officeID
            Return GetStorageAreas(oParams)
        End Function

        ''' <summary>Saves the usage of the entries marked Modified.</summary>
        Public Sub UpdateStorageArea(ByVal storageList As GlobalStorageList, ByVal userID As String)
            Dim xml As New System.Text.StringBuilder()
            Using writer As XmlWriter = XmlWriter.Create(xml, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                Dim xmls As New XmlSerializer(GetType(GlobalStorageList))
                xmls.Serialize(writer, storageList)
            End Using
            Dim oParams(1) As SqlParameter
            oParams(0) = New SqlParameter("@XmlInput", SqlDbType.Text)
            oParams(0).Value = xml.ToString()
            oParams(1) = New SqlParameter("@UserID", SqlDbType.VarChar, 64)
            oParams(1).Value = userID
            ExecuteNonQuery(Connection.ConnectionString, "spDOC_StorageAreaUpdate", oParams)
        End Sub

        ''' <summary>The storage areas of a company.</summary>
        Public Function GetStorageAreaList(ByVal officeID As Integer, ByVal organizationCode As String) As StorageAreaList
            Dim oReader As XmlReader = Nothing
            Dim oParams(1) As SqlParameter
            Try
                oParams(0) = New SqlParameter("@OfficeID", SqlDbType.Int)
                oParams(0).Value = officeID
                oParams(1) = New SqlParameter("@OrganizationCode", SqlDbType.VarChar, 15)
                oParams(1).Value = organizationCode
                oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_StorageAreaListGet", oParams)
                Return CType(New XmlSerializer(GetType(StorageAreaList)).Deserialize(oReader), StorageAreaList)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                End If
                CloseConnection()
            End Try
        End Function

    End Class

End Namespace
