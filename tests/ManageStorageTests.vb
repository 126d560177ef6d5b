''' <summary>
''' ManageStorage's jobs on storage areas, documents, versions and files made under a temporary
''' folder. Clients are added through Clients.
''' </summary>
Public Class ManageStorageTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit gives each test its own instance and so its own temporary root, which Dispose deletes
    ''' with everything in it.
    ''' </summary>
    Private ReadOnly root As String = NewFolder()
    ''' <summary>
    ''' Masking with &amp;HFFFFFFF clears the sign bit and the top bits, so the account runs from
    ''' 1000 to 268436455 and is never negative.
    ''' </summary>
    Private ReadOnly accountID As Integer = 1000 + (Guid.NewGuid().GetHashCode() And &HFFFFFFF)
    Private ReadOnly storage As New ManageStorage()

    Public Sub New()
        ' Also keeps the program's configuration once a SOAP proxy has started System.Web.
        SetDocumentVersion("Server")
        ' One catalog_setting row per client_portal value is created or repointed at IndexUrl; its
        ' server and user reappear in MoveLine.
        RunSql("insert into catalog_setting values (false, :'url', 'idx01', 'C:\Catalogs', 'indexer', 'secret') on conflict (client_portal) do update " &
               "set webservice_url = excluded.webservice_url, server = excluded.server, user_id = excluded.user_id, password = excluded.password", "url", IndexUrl)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Resets the version that the ASP tests switch to before removing the folders.
        SetDocumentVersion("Server")
        Directory.Delete(root, True)
    End Sub

    ''' <summary>The index server stand-in, served beside the client data service.</summary>
    Private Shared ReadOnly Property IndexUrl As String
        Get
            ' The leading "/" makes the relative URI replace the whole path of ClientServicesUrl,
            ' keeping only its scheme, host and port.
            Return New Uri(New Uri(System.Configuration.ConfigurationManager.AppSettings("ClientServicesUrl")), "/IndexServer.asmx").ToString()
        End Get
    End Property

    ''' <summary>A client of the account (unless another is given), added through Clients; its folder is folder\GUID.</summary>
    Private Function AddClient(ByVal org As String, ByVal folder As String, ByVal diskCost As Double, Optional ByVal account As Integer = 0) As String
        ' 0 means the class's own account; another account is passed to show that lookups leave it
        ' out.
        account = If(account = 0, accountID, account)
        Dim document As ClientDocumentEntity = ClientTests.NewDocument(account, 1, folder)
        document.OrganizationCode = org
        ' DocumentPath is the company folder itself, so Add puts the client's folder at
        ' folder\GUID; DiskCost feeds the usage tests.
        document.DocumentPath = folder
        document.DiskCost = diskCost
        ' "S" plus 8 hex digits keeps client IDs unique within the account.
        Return New Clients().Add(ClientTests.NewClient(account, "Storage test", "S" & Guid.NewGuid().ToString("N").Substring(0, 8)), document, "tester", False)
    End Function

    ''' <summary>A document of the client with one version per file, each file written in folder.</summary>
    Private Function AddDocument(ByVal client As String, ByVal folder As String, ByVal type As String, ByVal status As String, ByVal caseware As Boolean, ByVal ParamArray files() As String) As String
        Dim document As String = Guid.NewGuid().ToString()
        Directory.CreateDirectory(folder)
        For Each name As String In files
            ' Each file holds its own name as its text.
            File.WriteAllText(folder & "\" & name, name)
        Next
        ' WITH ORDINALITY numbers the versions from 1 in the order the files are given, so the
        ' second name becomes version 2; names are joined with '|' and split back.
        RunSql("insert into document (document_guid, client_guid, type, status, static_path, in_caseware_folder) values (:'d', :'g', :'t', :'s', :'p', :'cw');" &
               "insert into document_version select :'d'::uuid, n, :'p', f from unnest(string_to_array(:'f', '|')) with ordinality v(f, n)",
               "d", document, "g", client, "t", type, "s", status, "p", folder, "cw", caseware, "f", String.Join("|", files))
        Return document
    End Function

    ''' <summary>A storage area of the account's office 1; sizes in MB.</summary>
    Private Function AddArea(ByVal name As String, ByVal path As String, ByVal sizeMB As Double, ByVal usedMB As Double) As String
        ' Sizes are stored in bytes, as MB times 1048576, and the new serial_no is returned as
        ' text.
        Return RunSql("insert into storage_area (storage_name, storage_path, disk_size, disk_size_used, account_id, office_id) " &
                      "values (:'n', :'p', :'s'::float8 * 1048576, :'u'::float8 * 1048576, :'a', 1) returning serial_no",
                      "n", name, "p", path, "s", sizeMB, "u", usedMB, "a", accountID)
    End Function

    ''' <summary>Each storage area of the account with its usage in MB, as "S=6 T=12".</summary>
    Private Function AreaUsage() As String
        ' Bytes are divided back into MB, so 6291456 bytes used reads "S=6"; areas are joined in
        ' serial_no order.
        Return RunSql("select string_agg(storage_name || '=' || disk_size_used / 1048576, ' ' order by serial_no) from storage_area where account_id = :'a'", "a", accountID)
    End Function

    Private Shared Function FileNames(ByVal folder As String) As String()
        Return Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    Private Function MoveLine(ByVal pathToIndex As String, ByVal pathToRemove As String) As String
        ' Tab-separated in the form of the entries IndexServerCalls returns; the catalog is
        ' "Document_" followed by the account.
        Return String.Join(vbTab, "MoveIndexingFolders", "MachineName=idx01", "CatalogName=Document_" & accountID, "PathToIndex=" & pathToIndex,
                           "PathToRemove=" & pathToRemove, "UserIDForPathtoIndex=indexer", "Password=secret")
    End Function

    <Fact>
    Public Sub GetCompanytStorageListGivesTheAccountsCompaniesWithTheirUsage()
        AddClient(accountID & "-01", root, 3072)
        AddClient(accountID & "-01", root, 5120)
        AddClient(accountID & "-02", root, 2048)
        AddClient("other-01", root, 4096, accountID + 1)
        Dim companies = storage.GetCompanytStorageList(accountID, 1, "tester")
        ' DiskSpaceUsed is the company's total DiskCost over 1024: 3072 + 5120 = 8192 gives 8 for
        ' "-01", and 2048 gives 2 for "-02"; the other account's client is left out.
        Assert.Equal({accountID & "-01 1 8", accountID & "-02 1 2"}, companies.Select(Function(c) c.OrganizationCode & " " & c.OfficeID & " " & c.DiskSpaceUsed))
    End Sub

    <Fact>
    Public Sub MoveClientCopiesEligibleFilesRecordsThePathAndMovesTheIndex()
        Dim oldFolder As String = root & "\old\Docs\" & accountID
        Dim newFolder As String = root & "\new\Docs\" & accountID
        Dim client As String = AddClient(accountID & "-01", oldFolder, 0)
        Dim source As String = oldFolder & "\" & client
        ' Of five documents, only type N or S with status N outside the caseware folder are
        ' expected in the new folder, so s.txt moves while ss.txt, h.txt and cw.txt are not
        ' copied.
        AddDocument(client, source, "N", "N", False, "a1.txt", "a2.txt")
        AddDocument(client, source, "S", "N", False, "s.txt")
        AddDocument(client, source, "S", "S", False, "ss.txt")
        AddDocument(client, source, "H", "N", False, "h.txt")
        AddDocument(client, source, "N", "N", True, "cw.txt")
        Directory.CreateDirectory(root & "\portal")
        File.WriteAllText(root & "\portal\in.txt", "checked in")
        ' A portal check-in row whose file must be copied too, and a leftover temp_manage_storage
        ' row that a successful move must clear.
        RunSql("insert into portal_checkin_document values (:'g', :'d', 1, :'p', 'in.txt');" &
               "insert into temp_manage_storage (client_guid, document_guid, error_message) values (:'g', :'d', 'earlier')",
               "g", client, "d", Guid.NewGuid().ToString(), "p", root & "\portal")
        ' Preset so the test can show that MoveClient leaves message unchanged on success.
        Dim message As String = "as given"

        storage.MoveClient(client, newFolder, message, "tester")

        Assert.Equal({"a1.txt", "a2.txt", "in.txt", "s.txt"}, FileNames(newFolder & "\" & client))
        Assert.Equal(newFolder & "\" & client, New Clients().GetClientDocumentInfo(client, "tester").DocumentPath)
        Assert.Equal("0", RunSql("select count(*) from temp_manage_storage where client_guid = :'g'", "g", client))
        ' The index moves from the client's old folder to the new company folder.
        Assert.Contains(MoveLine(newFolder, source), IndexServerCalls())
        Assert.Equal("as given", message)
    End Sub

    <Fact>
    Public Sub MoveClientWithAMissingVersionFileLogsItAndRemovesTheTarget()
        Dim oldFolder As String = root & "\old\Docs\" & accountID
        Dim newFolder As String = root & "\new\Docs\" & accountID
        Dim client As String = AddClient(accountID & "-01", oldFolder, 0)
        Dim document As String = AddDocument(client, oldFolder & "\" & client, "N", "N", False, "kept.txt", "gone.txt")
        ' The file of version 2 is removed so that the copy fails partway.
        File.Delete(oldFolder & "\" & client & "\gone.txt")
        Dim message As String = ""

        Assert.Throws(Of DocumentException)(Sub() storage.MoveClient(client, newFolder, message, "tester"))

        ' The failure row is kept: the vote stays the helper's commit.
        Assert.Equal(EnterpriseServices.TransactionVote.Commit, EnterpriseServices.ContextUtil.MyTransactionVote)
        ' The row names the document, version 2 and the missing file.
        Assert.Equal(document & " 2 gone.txt", RunSql("select document_guid || ' ' || version || ' ' || document_name from temp_manage_storage where client_guid = :'g'", "g", client))
        ' The half-filled target folder is gone, and the record still points at the old folder.
        Assert.False(Directory.Exists(newFolder & "\" & client))
        Assert.Equal(oldFolder & "\" & client, New Clients().GetClientDocumentInfo(client, "tester").DocumentPath)
    End Sub

    <Fact>
    Public Sub AspMoveIsRefusedWithoutRoomAndBooksTheUsageOnceWhenItFits()
        ' In ASP mode the move is expected to check free space and book usage on the storage
        ' areas.
        SetDocumentVersion("ASP")
        AddArea("S", root & "\s", 100, 8)
        AddArea("F", root & "\f", 100, 99)
        ' In MB, S has 8 of 100 used, F 99 and T 10; the client's DiskCost of 2 MB fits T but not
        ' the 1 MB free in F.
        AddArea("T", root & "\t", 100, 10)
        Dim target As String = root & "\t\Docs\" & accountID
        Dim client As String = AddClient(accountID & "-01", root & "\s\Docs\" & accountID, 2 * 1048576)
        AddDocument(client, root & "\s\Docs\" & accountID & "\" & client, "N", "N", False, "v.txt")
        Dim message As String = "as given"

        Dim refused = Assert.Throws(Of DocumentException)(Sub() storage.MoveClient(client, root & "\f\Docs\" & accountID, message, "tester"))
        Assert.Equal("Target storage area does not have enough space for existing client storage.", refused.Message)
        storage.MoveClient(client, target, message, "tester")
        ' Booked once: S is 8 - 2 = 6 and T is 10 + 2 = 12, and the refused move left F at 99.
        Assert.Equal("S=6 F=99 T=12", AreaUsage())

        ' A second move to the area the client is in copies nothing and sends no index call.
        File.Delete(target & "\" & client & "\v.txt")
        ' Counted first, so any call sent by the next move would show as a longer list.
        Dim calls As Integer = IndexServerCalls().Length
        storage.MoveClient(client, target, message, "tester")
        ' The deleted v.txt is not copied back, which shows that the second move copies nothing.
        Assert.Empty(FileNames(target & "\" & client))
        Assert.Equal(target & "\" & client, New Clients().GetClientDocumentInfo(client, "tester").DocumentPath)
        Assert.Equal("S=6 F=99 T=12", AreaUsage())
        Assert.Equal(calls, IndexServerCalls().Length)
        Assert.Equal("as given", message)

        ' Refused in the area it is already in, the client keeps its folder there.
        File.WriteAllText(target & "\" & client & "\v.txt", "v")
        ' T is marked full, and even a move within T is refused while the client's file stays
        ' where it is.
        RunSql("update storage_area set disk_size_used = disk_size where account_id = :'a' and storage_name = 'T'", "a", accountID)
        Assert.Throws(Of DocumentException)(Sub() storage.MoveClient(client, target, message, "tester"))
        Assert.Equal({"v.txt"}, FileNames(target & "\" & client))
    End Sub

    <Fact>
    Public Sub MoveCompanyMovesEveryClientRecordsTheCompanyPathAndMovesTheCatalog()
        Dim org As String = accountID & "-01"
        Dim oldCompany As String = root & "\s\Docs\" & accountID
        Dim newCompany As String = root & "\t\Docs\" & accountID
        Dim oldArea As String = AddArea("S", root & "\s", 100, 0)
        Dim newArea As String = AddArea("T", root & "\t", 100, 0)
        ' The organization's company storage starts in area S at the old company folder.
        RunSql("insert into company_storage (organization_code, office_id, storage_area_path, serial_no, storage_name) values (:'org', 1, :'p', :'n', 'S')",
               "org", org, "p", oldCompany, "n", oldArea)
        Dim clients As String() = {AddClient(org, oldCompany, 0), AddClient(org, oldCompany, 0)}
        For Each client As String In clients
            AddDocument(client, oldCompany & "\" & client, "N", "N", False, "v.txt")
        Next
        Dim message As String = "as given"

        storage.MoveCompany(org, 1, newCompany, message, "tester")

        For Each client As String In clients
            Assert.Equal({"v.txt"}, FileNames(newCompany & "\" & client))
            Assert.Equal(newCompany & "\" & client, New Clients().GetClientDocumentInfo(client, "tester").DocumentPath)
        Next
        ' company_storage now holds the new folder together with the serial_no and name of T.
        Assert.Equal(newCompany & " " & newArea & " T", RunSql("select storage_area_path || ' ' || serial_no || ' ' || storage_name from company_storage where organization_code = :'org'", "org", org))
        ' The whole company catalog moves from the old company folder to the new one.
        Assert.Contains(MoveLine(newCompany, oldCompany), IndexServerCalls())
        Assert.Equal("as given", message)
    End Sub

    <Fact>
    Public Sub AspMoveCompanyBooksTheClientsUsageInMBOnce()
        SetDocumentVersion("ASP")
        Dim org As String = accountID & "-01"
        Dim oldCompany As String = root & "\s\Docs\" & accountID
        Dim oldArea As String = AddArea("S", root & "\s", 100, 10)
        AddArea("T", root & "\t", 100, 20)
        RunSql("insert into company_storage (organization_code, office_id, storage_area_path, serial_no, storage_name) values (:'org', 1, :'p', :'n', 'S')",
               "org", org, "p", oldCompany, "n", oldArea)
        ' DiskCost in bytes of 1 MB and 2 MB, 3 MB in all.
        For Each megabytes As Integer In {1, 2}
            Dim client As String = AddClient(org, oldCompany, megabytes * 1048576)
            AddDocument(client, oldCompany & "\" & client, "N", "N", False, "v.txt")
        Next
        Dim message As String = "as given"

        storage.MoveCompany(org, 1, root & "\t\Docs\" & accountID, message, "tester")
        ' S is 10 - 3 = 7 and T is 20 + 3 = 23.
        Assert.Equal("S=7 T=23", AreaUsage())

        ' A second move to the same folder books nothing more.
        storage.MoveCompany(org, 1, root & "\t\Docs\" & accountID, message, "tester")
        Assert.Equal("S=7 T=23", AreaUsage())
    End Sub

    <Fact>
    Public Sub IndexServerProxyAsyncFormReachesTheStandIn()
        Dim proxy As New IndexServerAdmin.IndexServer()
        proxy.Url = IndexUrl
        ' The Completed handler may run on another thread, so the test waits on this event for up
        ' to 30 seconds.
        Dim done As New System.Threading.ManualResetEvent(False)
        Dim completed As System.ComponentModel.AsyncCompletedEventArgs = Nothing
        ' Records the result and releases the wait.
        AddHandler proxy.MoveIndexingFoldersCompleted, Sub(sender, e)
                                                            completed = e
                                                            done.Set()
                                                        End Sub

        proxy.MoveIndexingFoldersAsync("idx01", "Document_" & accountID, "D:\new", "D:\old", "indexer", "secret")

        Assert.True(done.WaitOne(30000))
        ' A null Error means the asynchronous call completed without fault, and its arguments must
        ' appear as one recorded call.
        Assert.Null(completed.Error)
        Assert.Contains(MoveLine("D:\new", "D:\old"), IndexServerCalls())
    End Sub

End Class
