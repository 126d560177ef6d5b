''' <summary>Reading and saving clients through the client data service (issue 6).</summary>
Public Class ClientUpdateTests

    ''' <summary>
    ''' xUnit creates an instance per test, so each test has its own Clients.
    ''' </summary>
    Private ReadOnly clients As New Clients()

    Public Sub New()
        KeepProgramConfig()
    End Sub

    <Fact>
    Public Sub GetClientInfoReturnsTheAddedClient()
        ' Reuses the helpers of ClientTests; the "&" checks that the name is read back unchanged.
        Dim guid As String = ClientTests.AddClient(ClientTests.NewAccount(), 1, "Info & Co", "I1", NewFolder())
        Dim client As ClientEntity = clients.GetClientInfo(guid, "tester")
        Assert.Equal({"Info & Co", "I1", guid}, {client.commonInfo.Name1, client.commonInfo.id.NewId, client.commonInfo.ClientGUID})
    End Sub

    <Fact>
    Public Sub UpdateSavesNameAndIDAndRenamesTheUnmanagedFolder()
        Dim folder As String = NewFolder()
        ' caseWare is True so the "Old - O1" unmanaged folder exists and can be moved.
        Dim guid As String = ClientTests.AddClient(ClientTests.NewAccount(), 1, "Old", "O1", folder, caseWare:=True)
        Dim client As ClientEntity = clients.GetClientInfo(guid, "tester")
        client.commonInfo.Name1 = "New & Co"
        client.commonInfo.id.NewId = "N1"
        Dim document As ClientDocumentEntity = clients.GetClientDocumentInfo(guid, "tester")
        ' The caller sets the new unmanaged path; Update is expected to move the old folder there
        ' and leave nothing at the old name.
        document.UnmanagedPath = folder & "\unmanaged\New & Co - N1"
        clients.Update(client, document, "tester")

        client = clients.GetClientInfo(guid, "tester")
        document = clients.GetClientDocumentInfo(guid, "tester")
        ' Both the client view and the document view carry the new name and ID.
        Assert.Equal({"New & Co", "N1", "New & Co", "N1", folder & "\unmanaged\New & Co - N1"},
                     {client.commonInfo.Name1, client.commonInfo.id.NewId, document.Name1, document.ClientID, document.UnmanagedPath})
        Assert.True(Directory.Exists(Path.Combine(folder, "unmanaged", "New & Co - N1")))
        Assert.False(Directory.Exists(Path.Combine(folder, "unmanaged", "Old - O1")))
    End Sub

    <Fact>
    Public Sub UpdateRefusesUsedClientIDAndTaxClientIDs()
        Dim account As Integer = ClientTests.NewAccount(), folder As String = NewFolder()
        ClientTests.AddClient(account, 1, "First", "F1", folder, "P:501")
        Dim guid As String = ClientTests.AddClient(account, 1, "Second", "S1", folder)
        Dim client As ClientEntity = clients.GetClientInfo(guid, "tester")
        Dim document As ClientDocumentEntity = clients.GetClientDocumentInfo(guid, "tester")
        client.commonInfo.id.NewId = "F1"
        ' "F1" belongs to First in the same account, so Update must refuse it as Add does.
        Assert.Equal("Client ID Already Exists.", Assert.Throws(Of DocumentException)(Sub() clients.Update(client, document, "tester")).Message)
        ' Restored so that only the tax IDs can cause the next two refusals.
        client.commonInfo.id.NewId = "S1"
        ' First one ID under two tax types within the document, then P:501, which First already
        ' uses.
        For Each ids As String In {"P:502,B:502", "P:501"}
            document.MELRILIXClientIDList = ClientTests.TaxIDs(ids)
            Assert.Equal("Tax Client ID Already Exists.", Assert.Throws(Of DocumentException)(Sub() clients.Update(client, document, "tester")).Message)
        Next
    End Sub

    <Fact>
    Public Sub UpdateOfAClientTheServiceDoesNotKnowFailsAndLeavesTheRecord()
        Dim folder As String = NewFolder()
        Dim guid As String = ClientTests.AddClient(ClientTests.NewAccount(), 1, "Kept", "K1", folder)
        Dim client As ClientEntity = clients.GetClientInfo(guid, "tester")
        ' An unknown GUID; the changed client ID and unmanaged path show whether anything was
        ' saved despite the failure.
        client.commonInfo.ClientGUID = System.Guid.NewGuid().ToString()
        client.commonInfo.id.NewId = "K2"
        Dim document As ClientDocumentEntity = clients.GetClientDocumentInfo(guid, "tester")
        document.UnmanagedPath = folder & "\elsewhere"
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() clients.Update(client, document, "tester"))
        Assert.Equal({"Client update failed.", "Client not found."}, {ex.Message, ex.InnerException.Message})
        Assert.Equal(folder & "\unmanaged", clients.GetClientDocumentInfo(guid, "tester").UnmanagedPath)
    End Sub

End Class
