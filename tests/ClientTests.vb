''' <summary>
''' Adding and deleting clients through Clients (issue 4). Each test uses its own random account,
''' whose organization code is "account-01", and its own folders.
''' </summary>
Public Class ClientTests

    ''' <summary>
    ''' A single generator for every test that asks NewAccount, including those of other test
    ''' classes.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random()

    Public Sub New()
        KeepProgramConfig()
    End Sub

    Friend Shared Function NewAccount() As Integer
        ' Friend so the other test classes reuse it; accounts run from 100000 up to 999999998.
        Return Rnd.Next(100000, 999999999)
    End Function

    Friend Shared Function NewClient(ByVal account As Integer, ByVal name As String, ByVal id As String) As ClientEntity
        ' The least a client needs for Add: a name, an empty email and the client ID in id.NewId.
        Return New ClientEntity With {.AccountID = account, .commonInfo = New ClientCommonInfoEntity With {
            .Name1 = name, .PrimaryEmail = "", .id = New ClientIdEntity With {.NewId = id}}}
    End Function

    ''' <summary>A document record under folder; ids are tax client IDs as "P:100,G:101".</summary>
    Friend Shared Function NewDocument(ByVal account As Integer, ByVal office As Integer, ByVal folder As String, Optional ByVal ids As String = "") As ClientDocumentEntity
        ' Every document uses organization code "account-01" and splits folder into docs and
        ' unmanaged subfolders joined with backslashes.
        Return New ClientDocumentEntity With {.OrganizationCode = account & "-01", .OfficeID = office,
            .DocumentPath = folder & "\docs", .UnmanagedPath = folder & "\unmanaged",
            .Memo = New ClientMemoEntity, .udfList = New UDFValueEntityList, .MELRILIXClientIDList = TaxIDs(ids)}
    End Function

    ''' <summary>
    ''' Parses a spec such as "P:100,G:101" into entries of tax type and ID, each marked Insert; ""
    ''' gives an empty list, and an entry without ':' throws on the missing second part.
    ''' </summary>
    Friend Shared Function TaxIDs(ByVal spec As String) As MELRILIXClientIDEntityList
        Dim list As New MELRILIXClientIDEntityList
        For Each entry As String In spec.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            list.Add(New MELRILIXClientIDEntity With {.TaxType = entry.Split(":"c)(0), .MELRILIXClientID = entry.Split(":"c)(1), .RowState = RowState.Insert})
        Next
        Return list
    End Function

    Friend Shared Function AddClient(ByVal account As Integer, ByVal office As Integer, ByVal name As String, ByVal id As String, ByVal folder As String,
                                     Optional ByVal ids As String = "", Optional ByVal caseWare As Boolean = False) As String
        ' Clients.Add returns the new client's GUID; in this overload the user comes before the
        ' caseWare flag.
        Return New Clients().Add(NewClient(account, name, id), NewDocument(account, office, folder, ids), "tester", caseWare)
    End Function

    <Fact>
    Public Sub AddReturnsGuidWhoseRecordAndFolderExist()
        Dim account As Integer = NewAccount(), folder As String = NewFolder()
        ' The "&" checks that the name survives being stored and read back unchanged.
        Dim guid As String = AddClient(account, 7, "Acme & Sons", "A1", folder)
        Dim info As ClientDocumentEntity = New Clients().GetClientDocumentInfo(guid, "tester")
        Assert.Equal({guid, "Acme & Sons", "A1", account & "-01"}, {info.ClientGUID, info.Name1, info.ClientID, info.OrganizationCode})
        Assert.Equal({account, 7}, {info.AccountID, info.OfficeID})
        ' The client's own folder is the given DocumentPath with its GUID appended, and it exists
        ' on disk once Add returns.
        Assert.Equal(folder & "\docs\" & guid, info.DocumentPath)
        Assert.True(Directory.Exists(Path.Combine(folder, "docs", guid)))
    End Sub

    ''' <summary>A directory template of the account's organization; "*" marks a CaseWare entry.</summary>
    Private Shared Function NewTemplate(ByVal account As Integer, ByVal ParamArray entries() As String) As Integer
        ' RETURNING hands back the new template key, which CInt converts from what RunSql returns.
        Dim key As Integer = CInt(RunSql("insert into directory_template (organization_code, template_name) values (:'org', 'T') returning directory_template_key", "org", account & "-01"))
        For Each entry As String In entries
            ' A leading "*" is stripped from the name and stored as is_caseware, so "*Audit\Work"
            ' becomes "Audit\Work" with True.
            RunSql("insert into directory_template_detail (directory_template_key, directory_name, is_caseware) values (:'key', :'name', :'cw')",
                   "key", key, "name", entry.TrimStart("*"c), "cw", entry.StartsWith("*"))
        Next
        Return key
    End Function

    <Fact>
    Public Sub AddWithCaseWareMakesUnmanagedFolderAndCaseWareEntries()
        Dim account As Integer = NewAccount(), folder As String = NewFolder(), clients As New Clients()
        Dim doc As ClientDocumentEntity = NewDocument(account, 1, folder)
        doc.DirectoryTemplateKey = NewTemplate(account, "*Audit", "*Audit\Work", "Tax")
        clients.Add(NewClient(account, "Beta", "B1"), doc, "tester", True)
        ' The unmanaged folder is named "Name - ID", here "Beta - B1".
        Dim unmanaged As String = Path.Combine(folder, "unmanaged", "Beta - B1")
        ' Only the flagged entries are made: "Audit" is the single top-level folder, "Tax" is
        ' absent, and the nested "Audit\Work" exists.
        Assert.Equal({"Audit"}, Directory.GetDirectories(unmanaged).Select(AddressOf Path.GetFileName))
        Assert.True(Directory.Exists(Path.Combine(unmanaged, "Audit", "Work")))
        doc = NewDocument(account, 1, folder)
        doc.DirectoryTemplateKey = NewTemplate(account, "Tax")
        clients.Add(NewClient(account, "Gamma", "G1"), doc, "tester", True)
        ' GetFileSystemEntries throws if the folder is missing, so this also shows the folder is
        ' made even when the template has no flagged entries.
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(folder, "unmanaged", "Gamma - G1")))
    End Sub

    <Fact>
    Public Sub AddRefusesUsedClientIDAndReportsInsertError()
        Dim account As Integer = NewAccount(), folder As String = NewFolder(), clients As New Clients()
        Dim guid As String = AddClient(account, 1, "Delta", "D1", folder)
        ' Client IDs are unique per account, so reusing "D1" there is refused.
        Dim ex = Assert.Throws(Of DocumentException)(Function() clients.Add(NewClient(account, "Other", "D1"), NewDocument(account, 1, folder), "tester", False))
        Assert.Equal("Client ID Already Exists.", ex.Message)
        Assert.True(clients.ClientIDExists("D1", Nothing, account, "tester"))
        ' Passing the owner's GUID leaves it out of the check, and another account does not see
        ' "D1" at all.
        Assert.False(clients.ClientIDExists("D1", guid, account, "tester"))
        Assert.False(clients.ClientIDExists("D1", Nothing, account + 1, "tester"))
        ' A name longer than its column: spcmn_clientInsert answers <Error>...</Error>.
        Dim err = Assert.Throws(Of ApplicationException)(Function() clients.Add(NewClient(account, New String("n"c, 46), "D2"), NewDocument(account, 1, folder), "tester", False))
        ' The ApplicationException carries the procedure's answer as its inner exception.
        Assert.StartsWith("<Error>", err.InnerException.Message)
    End Sub

    <Fact>
    Public Sub AddRefusesDuplicateAndUsedTaxClientIDs()
        Dim account As Integer = NewAccount(), folder As String = NewFolder(), clients As New Clients()
        Dim guid As String = AddClient(account, 1, "Epsilon", "E1", folder, "P:500")
        ' Each case must be refused: an ID repeated within one document, the same ID under two tax
        ' types in one document, and "500", already used as P by Epsilon, under B or P.
        For Each ids As String In {"P:501,P:501", "B:502,P:502", "G:503,B:503", "B:500", "P:500"}
            Dim doc As ClientDocumentEntity = NewDocument(account, 1, folder, ids)
            Dim ex = Assert.Throws(Of DocumentException)(Function() clients.Add(NewClient(account, "Zeta", "Z1"), doc, "tester", False))
            Assert.Equal("Tax Client ID Already Exists.", ex.Message)
        Next
        ' Only entries already in use come back, each with its owner's GUID; the free P:504 is
        ' left out.
        Dim used As MELRILIXClientIDEntityList = clients.MELRILIXClientIDExists(TaxIDs("P:504,P:500"), account, "tester")
        Assert.Equal({"P:500:" & guid}, used.Select(Function(e) e.TaxType & ":" & e.MELRILIXClientID & ":" & e.ClientGUID))
    End Sub

    <Fact>
    Public Sub DefaultTaxClientIDFollowsSysDefTaxTypeElseFirstEntry()
        Dim account As Integer = NewAccount(), folder As String = NewFolder(), clients As New Clients()
        ' With SysDefTaxType set for the organization, the G entry becomes the default though P is
        ' listed first, and the list comes back G before P.
        RunSql("insert into organization_configuration values (:'org', 'SysDefTaxType', 'Gfx Tax')", "org", account & "-01")
        Dim guid As String = AddClient(account, 1, "Eta", "H1", folder, "P:600,G:601")
        Assert.Equal({"G:601:True", "P:600:False"}, clients.GetMELRILIXClientIDList(guid, Nothing, "tester").Select(Function(e) e.TaxType & ":" & e.MELRILIXClientID & ":" & e.DefaultMELRILIXClientID))
        ' The second argument narrows the list to one tax type.
        Assert.Equal({"600"}, clients.GetMELRILIXClientIDList(guid, "P", "tester").Select(Function(e) e.MELRILIXClientID))
        Assert.Equal("601", clients.GetClientDocumentInfo(guid, "tester").MELRILIXClientID)
        Dim other As Integer = NewAccount()
        guid = AddClient(other, 1, "Theta", "T1", folder, "G:700,P:701")
        ' In another account with no such setting, the first entry given, G:700, becomes the
        ' default.
        Assert.Equal("700", clients.GetClientDocumentInfo(guid, "tester").MELRILIXClientID)
    End Sub

    <Fact>
    Public Sub DeleteRemovesFoldersAndRecordButNotAClientWithDocuments()
        Dim account As Integer = NewAccount(), folder As String = NewFolder(), clients As New Clients()
        ' caseWare is True so each client also has an unmanaged "Name - ID" folder whose removal
        ' can be checked.
        Dim gone As String = AddClient(account, 1, "Iota", "I1", folder, caseWare:=True)
        Dim kept As String = AddClient(account, 1, "Kappa", "K1", folder, caseWare:=True)
        ' A document row for Kappa is what must stop its deletion.
        RunSql("insert into document (document_guid, client_guid) values (gen_random_uuid(), :'c')", "c", kept)
        File.WriteAllText(Path.Combine(folder, "docs", kept, "letter.txt"), "kept")
        ' Deleting Iota removes its docs folder, its unmanaged folder and its record, which frees
        ' client ID "I1".
        Assert.True(clients.Delete(gone, False, "tester"))
        Assert.False(Directory.Exists(Path.Combine(folder, "docs", gone)))
        Assert.False(Directory.Exists(Path.Combine(folder, "unmanaged", "Iota - I1")))
        Assert.False(clients.ClientIDExists("I1", Nothing, account, "tester"))
        Dim ex = Assert.Throws(Of ApplicationException)(Function() clients.Delete(kept, False, "tester"))
        ' Mono's SqlException.Message repeats the error's text on a second line.
        Assert.All(ex.Message.Split(ControlChars.Lf), Sub(line) Assert.Equal("The client cannot be deleted because it still has documents.", line))
        ' The refused delete leaves Kappa's files, unmanaged folder and client ID as they were.
        Assert.True(File.Exists(Path.Combine(folder, "docs", kept, "letter.txt")))
        Assert.True(Directory.Exists(Path.Combine(folder, "unmanaged", "Kappa - K1")))
        Assert.True(clients.ClientIDExists("K1", Nothing, account, "tester"))
    End Sub

    <Fact>
    Public Sub AClientWithNoUnmanagedPathIsUpdatedAndDeleted()
        Dim account As Integer = NewAccount(), folder As String = NewFolder(), clients As New Clients()
        Dim document As ClientDocumentEntity = NewDocument(account, 1, folder)
        ' No unmanaged path on add; it is read back as "" rather than Nothing.
        document.UnmanagedPath = Nothing
        Dim guid As String = clients.Add(NewClient(account, "Lambda", "L1"), document, "tester", False)
        document = clients.GetClientDocumentInfo(guid, "tester")
        Assert.Equal("", document.UnmanagedPath)
        ' Cleared again so that Update and Delete also run with a null unmanaged path.
        document.UnmanagedPath = Nothing
        clients.Update(clients.GetClientInfo(guid, "tester"), document, "tester")
        clients.Delete(guid, False, "tester")
        Assert.False(Directory.Exists(Path.Combine(folder, "docs", guid)))
        Assert.False(clients.ClientIDExists("L1", Nothing, account, "tester"))
    End Sub

End Class
