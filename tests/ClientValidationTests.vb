''' <summary>Jobs of Clients that answer before any data access.</summary>
Public Class ClientValidationTests

    <Fact>
    Public Sub IsValidEmailAcceptsAndRefusesAddresses()
        Dim clients As New Clients()
        Assert.True(clients.IsValidEmail("jane.doe@example.com"))
        Assert.True(clients.IsValidEmail("j_doe@mail.example.co"))
        ' Refused: no @, two @, an empty local part or domain, a space, a dot at either end of the
        ' local part or a doubled dot, and a last label of one or four letters.
        For Each address As String In {"jane.example.com", "jane@doe@example.com", "@example.com", "jane@",
                                       "ja ne@example.com", ".jane@example.com", "jane.@example.com",
                                       "jane@example.c", "jane@example.info", "jane..doe@example.com"}
            Assert.False(clients.IsValidEmail(address), address)
        Next
    End Sub

    ''' <summary>
    ''' Built field by field with a fixed account of 1, since every case here is expected to fail on
    ''' its fields.
    ''' </summary>
    Private Shared Function NewClient(ByVal name As String, ByVal id As String, ByVal email As String) As ClientEntity
        Dim client As New ClientEntity()
        client.AccountID = 1
        client.commonInfo = New ClientCommonInfoEntity()
        client.commonInfo.Name1 = name
        client.commonInfo.PrimaryEmail = email
        client.commonInfo.id = New ClientIdEntity()
        client.commonInfo.id.NewId = id
        Return client
    End Function

    <Fact>
    Public Sub AddRefusesInvalidClientBeforeDataAccess()
        ' Each case is a name, ID and email with the expected message; a name of only spaces
        ' counts as missing.
        Dim cases = {
            ({"  ", "C1", ""}, "Client Name is a required field."),
            ({"Smith", "", ""}, "Client ID is a required field."),
            ({"Smith", "C1", "smith@"}, "Please enter a valid email address.")}
        For Each c In cases
            Dim ex = Assert.Throws(Of DocumentException)(
                Function() New Clients().Add(NewClient(c.Item1(0), c.Item1(1), c.Item1(2)), New ClientDocumentEntity(), "tester", False))
            Assert.Equal(c.Item2, ex.Message)
        Next
        ' Nine characters, the doubled quote standing for one; each of them, in the name or in the
        ' ID, gives the same fixed message.
        For Each bad As Char In "\/:*?""<>|"
            Dim nameEx = Assert.Throws(Of DocumentException)(
                Function() New Clients().Add(NewClient("Sm" & bad & "ith", "C1", ""), New ClientDocumentEntity(), "tester", False))
            Assert.Equal("Invalid Client Name / \: * ? < > | ", nameEx.Message)
            Dim idEx = Assert.Throws(Of DocumentException)(
                Function() New Clients().Add(NewClient("Smith", "C" & bad, ""), New ClientDocumentEntity(), "tester", False))
            Assert.Equal("Invalid Client ID / \: * ? < > | ", idEx.Message)
        Next
    End Sub

End Class
