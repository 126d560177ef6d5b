Imports System.Configuration

''' <summary>
''' Jobs of PublishClient on clients added through Clients. Portal documents, the licensed space,
''' the e-mail configuration and the index server catalog settings are put in with SQL, as no
''' public job creates them.
''' </summary>
Public Class PublishClientTests

    ''' <summary>
    ''' The acting user passed to every PublishClient call in these tests.
    ''' </summary>
    Private Const UserId As String = "tester"
    ''' <summary>
    ''' Shared so each client gets a six-digit account number from 100000 to 999998, because Next
    ''' excludes its upper bound; repeated runs on the same database therefore rarely reuse an
    ''' account.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random()

    Public Sub New()
        ' Puts the program configuration system back in place, so that ConfigurationManager reads
        ' in the helpers below see the config file.
        KeepProgramConfig()
    End Sub

    ''' <summary>
    ''' Holds one test client's identifiers, plus the two values Publish reads back: the admin
    ''' Password and the stored publish Code.
    ''' </summary>
    Private Class Portal
        Public ClientGUID, Name, Org, Folder, Password As String
        Public Account, Code As Integer
    End Class

    ''' <summary>A new client added through Clients; its client-area folder path lies under a new temporary folder.</summary>
    Private Shared Function NewClient() As Portal
        ' Only the temporary parent folder exists at this point; "clients\C1" is not created here,
        ' so the tests can check whether publishing makes it.
        Dim p As New Portal With {.Account = Rnd.Next(100000, 999999), .Folder = NewFolder() & "\clients\C1"}
        ' For example, account 123456 gives "123456-01"; the email_configuration rows inserted in
        ' these tests are keyed by this value.
        p.Org = p.Account & "-01"
        ' The GUID makes the name unique, so MailsMentioning finds only this client's mail even
        ' when the pickup folder holds older mails.
        p.Name = "Smith " & Guid.NewGuid().ToString("N")
        ' The last argument is a second new temporary folder, separate from the client-area folder
        ' in p.Folder.
        p.ClientGUID = ClientTests.AddClient(p.Account, 1, p.Name, "C" & p.Account, NewFolder())
        Return p
    End Function

    ''' <summary>Publishes the client as a calling program does; returns the caller's ClientCreateData.</summary>
    Private Shared Function Publish(ByVal p As Portal, ByVal clientArea As Boolean, ByVal diskCost As Double) As PublishClientCreateEntity
        Dim list As New PublishClientList()
        ' A single entry carries the client-area flag, the disk cost and the folder that the tests
        ' check after the call.
        list.Add(New PublishClientEntity With {.ClientGUID = p.ClientGUID, .ClientID = "C" & p.Account, .ClientName = p.Name,
                                               .OrganizationCode = p.Org, .DiskCost = diskCost, .ClientArea = clientArea, .Clientareadir = p.Folder})
        Dim apps As New ClientPortal.Entity.Admin.FileAppsEntityList()
        apps.Add(New ClientPortal.Entity.Admin.FileAppsEntity With {.AccountID = p.Account, .FileExtension = "pdf", .ApplicationName = "Reader"})
        Dim settings As New ClientPortal.Entity.Admin.SystemConfigEntityList()
        settings.Add(New ClientPortal.Entity.Admin.SystemConfigEntity With {.ConfigurationName = "Theme", .ConfigurationValue = "Blue"})
        ' DirectoryPath goes in with the folder; after Add the tests read this object's
        ' OrganizationCode for the catalog outcome.
        Dim created As New PublishClientCreateEntity With {.DirectoryPath = p.Folder}
        ' DocUserData is set so that Add has a document user to fill; the generated admin password
        ' is read back from this object after the call.
        Dim user As New ClientPortal.Entity.UserSecurity.UserEntity With {.DocUserData = New ClientPortal.Entity.UserSecurity.DocUserEntity()}
        Dim portalClient As New PublishClient()
        ' "Acme" is the company name that the notification mail shows for <Company Name>.
        portalClient.Add(1, list, New PublishCompanyCreateEntity(), created, apps, settings,
                         New ClientPortal.Entity.Admin.CP_SearchConfigEntity With {.SearchName = "Basic", .SearchFields = "Name"},
                         New ClientPortal.Entity.Admin.CP_SearchConfigEntity With {.SearchName = "Advanced", .SearchFields = "Name,Year"},
                         New ClientPortal.Entity.Admin.CP_QuickSearchEntity With {.SearchFields = "Name"}, user, "", "Acme", UserId)
        p.Password = user.Password
        ' The code is read from the stored portal's first row rather than from created, so it
        ' matches what GetUserList and the SQL checks use.
        p.Code = New PublishClient().GetPublishClient(p.ClientGUID, UserId)(0).PublishCode
        Return created
    End Function

    Private Shared Sub SetCatalogSettings()
        ' Only the authority (host and port) of ClientServicesUrl is kept, so the index server is
        ' reached on the same host and port, at /IndexServer.asmx.
        Dim url As String = "http://" & New Uri(ConfigurationManager.AppSettings("ClientServicesUrl")).Authority & "/IndexServer.asmx"
        ' The insert is positional, so it depends on the column order of catalog_setting; on a
        ' repeat run the upsert refreshes only the URL.
        RunSql("insert into catalog_setting values (true, :'u', 'IDX01', 'E:\Catalogs\', 'svc', 'pw') " &
               "on conflict (client_portal) do update set webservice_url = excluded.webservice_url", "u", url)
    End Sub

    Private Shared Sub AddPortalDocument(ByVal p As Portal)
        ' The organization code is stored as the publish code in text form, matching what
        ' DocumentExists is given, so this must run after Publish has set p.Code.
        RunSql("insert into cp_document (document_guid, client_guid, organization_code) values (:'d', :'g', :'o')",
               "d", Guid.NewGuid().ToString(), "g", p.ClientGUID, "o", CStr(p.Code))
    End Sub

    ''' <summary>The config's mail pickup folder, made when missing, as SmtpClient writes only into one that exists.</summary>
    Private Shared Function PickupFolder() As String
        Dim smtp = CType(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), System.Net.Configuration.SmtpSection)
        ' CreateDirectory also returns an existing folder unchanged, so this serves both to get
        ' the folder and to make it.
        Return Directory.CreateDirectory(smtp.SpecifiedPickupDirectory.PickupDirectoryLocation).FullName
    End Function

    Private Shared Function MailsMentioning(ByVal text As String) As String()
        ' Reads every mail in the folder, including those from earlier runs, and keeps the ones
        ' containing the text.
        Return Directory.GetFiles(PickupFolder()).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains(text)).ToArray()
    End Function

    <Fact>
    Public Sub AddPublishesThePortal()
        ' The catalog settings must exist before Publish for the "Catalog created" result and the
        ' CreateCatalog call to appear.
        SetCatalogSettings()
        Dim p As Portal = NewClient()
        PickupFolder()
        ' Add expands the placeholders in the subject and body; the mail has two recipients,
        ' separated by a comma and a space.
        RunSql("insert into email_configuration values (:'o', 'newClientCreation', 'New client <Client Name>', " &
               "'Portal <Portal ID> for <Client ID> <Client Name> of <Company Name>', 'office@example.com, clerk@example.com')", "o", p.Org)
        Dim created As PublishClientCreateEntity = Publish(p, True, 10)

        ' After Add, OrganizationCode holds the catalog result text rather than an organization
        ' code.
        Assert.Equal("Catalog created", created.OrganizationCode)
        Dim portal As PublishClientEntity = New PublishClient().GetPublishClient(p.ClientGUID, UserId).Single()
        Assert.Equal(p.Folder, portal.Clientareadir)
        Assert.True(portal.ClientArea)
        Assert.True(Directory.Exists(p.Folder))
        ' Drops the last path segment, for example ...\clients\C1 becomes ...\clients; Compress
        ' and the catalog's index path both sit at this level.
        Dim parent As String = p.Folder.Substring(0, p.Folder.LastIndexOf("\"))
        Assert.True(Directory.Exists(parent & "\Compress"))
        Dim admin As PublishUserEntity = New PublishClient().GetUserList(p.Code, UserId).Single()
        ' With code 42, for example, both the user ID and the first name are "admin42", and the
        ' stored password equals the one returned through user.
        Assert.Equal({"admin" & p.Code, "admin" & p.Code, p.Password}, {admin.UserID, admin.FirstName, admin.Password})
        Assert.NotEqual("dms" & p.Code, p.Password)
        Dim code As String = CStr(p.Code)
        ' psql -A joins columns with "|"; "2|2" means the organization has two security groups and
        ' the admin belongs to both.
        Assert.Equal("2|2", RunSql("select count(*), count(u.user_id) from cp_security_group g left join cp_user_group u " &
                                   "on u.organization_code = g.organization_code and u.group_code = g.group_code and u.user_id = :'u' " &
                                   "where g.organization_code = :'c'", "u", admin.UserID, "c", code))
        ' Each subquery gives one column; the search configurations are ordered by name, so
        ' Advanced comes before Basic.
        Assert.Equal("pdf Reader " & p.Account & "|Theme Blue|Advanced Name,Year;Basic Name|Name", RunSql(
            "select (select string_agg(file_extension || ' ' || application_name || ' ' || account_id, ';') from cp_file_apps where organization_code = :'c'), " &
            "(select string_agg(configuration_name || ' ' || configuration_value, ';') from cp_system_config where organization_code = :'c'), " &
            "(select string_agg(search_name || ' ' || search_fields, ';' order by search_name) from cp_search_config where organization_code = :'c'), " &
            "(select search_fields from cp_quick_search where organization_code = :'c')", "c", code))
        Dim mail As String = MailsMentioning(p.Name).Single()
        Assert.Contains("Portal " & code & " for C" & p.Account & " " & p.Name & " of Acme", mail)
        Assert.Contains("Subject: New client " & p.Name, mail)
        Assert.Contains("office@example.com", mail)
        Assert.Contains("clerk@example.com", mail)
        ' Log fields are tab-separated; matching with a tab on both sides tests the whole
        ' CatalogName and PathToIndex values.
        Assert.Contains(IndexServerCalls(), Function(l) l.StartsWith("CreateCatalog") AndAlso l.Contains(vbTab & "CatalogName=CP_" & p.Account & vbTab) _
                        AndAlso l.Contains(vbTab & "PathToIndex=" & parent & vbTab))

        ' An organization without the event configured gets no notification.
        Dim other As Portal = NewClient()
        ' No email_configuration row exists for this client's Org.
        Publish(other, True, 10)
        Assert.Empty(MailsMentioning(other.Name))
        Assert.NotEqual(p.Password, other.Password)
    End Sub

    <Fact>
    Public Sub AddInAspRefusesDiskCostAboveLicensedSpace()
        Dim p As Portal = NewClient()
        ' Licenses 500 MB to this account.
        RunSql("insert into account_disk_space values (:'a', 500)", "a", p.Account)
        ' Under "ASP" the disk cost is checked against the licensed space; Finally restores
        ' "Server" because the setting is saved to the config file and would affect later tests.
        SetDocumentVersion("ASP")
        Try
            ' 600 is above 500, so Add throws; the limit appears with two decimals.
            Dim ex = Assert.Throws(Of ApplicationException)(Function() Publish(p, True, 600))
            Assert.Equal("Disk space should be less than Licensed disk space - 500.00 MB.", ex.Message)
        Finally
            SetDocumentVersion("Server")
        End Try
        ' The refusal leaves neither a stored portal nor the client-area folder.
        Assert.Empty(New PublishClient().GetPublishClient(p.ClientGUID, UserId))
        Assert.False(Directory.Exists(p.Folder))

        ' A later step that fails leaves a client-area folder that was there before as it was.
        Directory.CreateDirectory(p.Folder)
        File.WriteAllText(p.Folder & "\kept.txt", "kept")
        ' "no address" as the recipient makes sending the mail throw a FormatException after the
        ' folder step.
        RunSql("insert into email_configuration values (:'o', 'newClientCreation', 'S', 'B', 'no address')", "o", p.Org)
        Assert.Throws(Of FormatException)(Function() Publish(p, True, 10))
        Assert.True(File.Exists(p.Folder & "\kept.txt"))
    End Sub

    <Fact>
    Public Sub UpdateKeepsTheClientAreaFolderInStep()
        Dim p As Portal = NewClient()
        Dim pc As New PublishClient()
        Publish(p, False, 10)
        ' With ClientArea off, publishing creates no folder.
        Assert.False(Directory.Exists(p.Folder))
        Dim list As PublishClientList = pc.GetPublishClient(p.ClientGUID, UserId)
        list(0).ClientArea = True
        ' Switching ClientArea on through Update creates the folder.
        pc.Update(list, p.Account, UserId)
        Assert.True(Directory.Exists(p.Folder))
        Assert.True(pc.GetPublishClient(p.ClientGUID, UserId)(0).ClientArea)

        AddPortalDocument(p)
        Assert.True(pc.DocumentExists(New Guid(p.ClientGUID), CStr(p.Code)))
        list(0).ClientArea = False
        ' Switching it off is refused while the portal holds documents, and the folder stays.
        Dim ex = Assert.Throws(Of DocumentException)(Sub() pc.Update(list, p.Account, UserId))
        Assert.Equal("Delete client area documents before deleting the client area.", ex.Message)
        Assert.True(Directory.Exists(p.Folder))

        RunSql("delete from cp_document where client_guid = :'g'", "g", p.ClientGUID)
        Assert.False(pc.DocumentExists(New Guid(p.ClientGUID), CStr(p.Code)))
        ' With the documents gone, the same Update removes the folder and clears the flag.
        pc.Update(list, p.Account, UserId)
        Assert.False(Directory.Exists(p.Folder))
        Assert.False(pc.GetPublishClient(p.ClientGUID, UserId)(0).ClientArea)
    End Sub

    <Fact>
    Public Sub APortalWithNoFolderIsUpdatedAndDeleted()
        Dim p As Portal = NewClient()
        ' Both Clientareadir and DirectoryPath reach Add as Nothing.
        p.Folder = Nothing
        Dim pc As New PublishClient()
        Publish(p, False, 10)
        Dim list As PublishClientList = pc.GetPublishClient(p.ClientGUID, UserId)
        list(0).DiskCost = 20
        pc.Update(list, p.Account, UserId)
        Assert.Equal(20, pc.GetPublishClient(p.ClientGUID, UserId)(0).DiskCost)
        pc.DeleteClientPortal(New Guid(p.ClientGUID), UserId)
        Assert.Empty(pc.GetPublishClient(p.ClientGUID, UserId))
    End Sub

    <Fact>
    Public Sub DeleteClientPortalRemovesPortalAndFolder()
        Dim p As Portal = NewClient()
        Dim pc As New PublishClient()
        Publish(p, True, 10)
        AddPortalDocument(p)
        File.WriteAllText(p.Folder & "\kept.txt", "kept")
        ' Deleting is refused while documents exist, and the folder, its file and the portal all
        ' stay.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() pc.DeleteClientPortal(New Guid(p.ClientGUID), UserId))
        ' Mono's SqlException.Message repeats the error's text on a second line.
        Assert.All(ex.Message.Split(ControlChars.Lf), Sub(line) Assert.Equal("The client portal holds documents. Delete them before deleting the client portal.", line))
        Assert.True(File.Exists(p.Folder & "\kept.txt"))
        Assert.NotEmpty(pc.GetPublishClient(p.ClientGUID, UserId))

        RunSql("delete from cp_document where client_guid = :'g'", "g", p.ClientGUID)
        ' Once the documents are removed, deletion takes away the portal, its users and the
        ' folder.
        pc.DeleteClientPortal(New Guid(p.ClientGUID), UserId)
        Assert.Empty(pc.GetPublishClient(p.ClientGUID, UserId))
        Assert.Empty(pc.GetUserList(p.Code, UserId))
        Assert.False(Directory.Exists(p.Folder))
    End Sub

End Class
