Imports MELRILIX.Document.Entity.Admin

Namespace Document.DAL.Admin

    ''' <summary>Data access for directory templates.</summary>
    <Transaction(TransactionOption.Supported)> Public Class DirectoryTemplateDALC
        Inherits DALCBase

        ''' <summary>The folder entries of a directory template.</summary>
        Public Function GetDirectoryTemplateDetail(ByVal dirTempCode As Integer) As DirTemplateDetailEntityList
            Return ReadXml(Of DirTemplateDetailEntityList)("spDOC_DirectoryTemplateDetailGet", {Parameter("@DirectoryTemplateKey", SqlDbType.Int, dirTempCode)})
        End Function

    End Class

End Namespace
