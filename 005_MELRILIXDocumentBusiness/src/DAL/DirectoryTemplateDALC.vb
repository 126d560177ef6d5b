Imports MELRILIX.Document.Entity.Admin

Namespace Document.DAL.Admin

    ''' <summary>Data access for directory templates.</summary>
    <Transaction(TransactionOption.Supported)> Public Class DirectoryTemplateDALC
        Inherits PfxBaseService

        ''' <summary>The folder entries of a directory template.</summary>
        Public Function GetDirectoryTemplateDetail(ByVal dirTempCode As Integer) As DirTemplateDetailEntityList
            Dim oReader As XmlReader = Nothing
            Dim oParams(0) As SqlParameter
            Try
                oParams(0) = New SqlParameter("@DirectoryTemplateKey", SqlDbType.Int)
                oParams(0).Value = dirTempCode
                oReader = ExecuteXmlReaderPfx(Connection.ConnectionString, "spDOC_DirectoryTemplateDetailGet", oParams)
                Dim ser As New XmlSerializer(GetType(DirTemplateDetailEntityList))
                Return CType(ser.Deserialize(oReader), DirTemplateDetailEntityList)
            Finally
                If Not oReader Is Nothing Then
                    oReader.Close()
                End If
                CloseConnection()
            End Try
        End Function

    End Class

End Namespace
