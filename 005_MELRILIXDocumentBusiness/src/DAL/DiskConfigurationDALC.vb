Namespace Document.DAL.Document

    <Transaction(TransactionOption.Supported)>
    Public Class DiskConfigurationDALC
        Inherits PfxBaseService

        ''' <summary>The account's licensed disk space in MB.</summary>
        Public Function GetAllotedDiskSpace(ByVal accountID As Integer) As Double
            Dim oParams(0) As SqlParameter
            oParams(0) = New SqlParameter("@AccountID", SqlDbType.Int)
            oParams(0).Value = accountID
            Return CDbl(ExecuteScalarData("spDOC_AllottedDiskSpaceGet", CommandType.StoredProcedure, oParams))
        End Function

    End Class

End Namespace
