Namespace Document.DAL.Document

    ''' <summary>
    ''' With TransactionOption.Supported, the component joins a caller's COM+ transaction when one
    ''' exists; otherwise it runs without one.
    ''' </summary>
    <Transaction(TransactionOption.Supported)>
    Public Class DiskConfigurationDALC
        Inherits DALCBase

        ''' <summary>The account's licensed disk space in MB.</summary>
        Public Function GetAllotedDiskSpace(ByVal accountID As Integer) As Double
            ' CDbl turns the procedure's scalar result into a Double; an integer 500, for example,
            ' becomes 500.0.
            Return CDbl(ExecuteScalarData("spDOC_AllottedDiskSpaceGet", CommandType.StoredProcedure, {Parameter("@AccountID", SqlDbType.Int, accountID)}))
        End Function

    End Class

End Namespace
