Imports MELRILIX.Document.Tests.ClientTests

''' <summary>Client lists and lookups of Clients (issue 5), on clients each test adds itself.</summary>
Public Class ClientListTests

    ''' <summary>
    ''' xUnit builds a new instance for every test, so KeepProgramConfig runs before each one.
    ''' </summary>
    Public Sub New()
        KeepProgramConfig()
    End Sub

    Private Shared Function Names(ByVal list As ClientDocumentEntityList) As String()
        ' Names are sorted ordinally so the asserts depend neither on the order the service
        ' returns clients in nor on culture.
        Return list.Select(Function(c) c.Name1).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray()
    End Function

    <Fact>
    Public Sub GetClientListByNameBeginsWithOrContains()
        ' The organization code "account-01" is the one ClientTests.NewDocument gives every client
        ' it builds.
        Dim account As Integer = NewAccount(), folder As String = NewFolder(), org As String = account & "-01", clients As New Clients()
        AddClient(account, 1, "Smith Ltd", "S1", folder)
        AddClient(account, 1, "Blacksmith", "S2", folder)
        AddClient(account, 1, "Jones", "S3", folder)
        AddClient(account, 2, "Smithers", "S4", folder)
        ' "Smithers" is in office 2, so office 1 queries never return it; "Blacksmith" matches
        ' only once the search is Contains.
        Assert.Equal({"Smith Ltd"}, Names(clients.GetClientList(org, 1, "Smi", SearchTypes.BeginsWith, "tester")))
        ' The lowercase "smi" still matches "Smith Ltd", so Contains is expected to ignore case.
        Assert.Equal({"Blacksmith", "Smith Ltd"}, Names(clients.GetClientList(org, 1, "smi", SearchTypes.Contains, "tester")))
    End Sub

    <Fact>
    Public Sub GetClientListByClientEntityWithSearchTypeAndExclusions()
        Dim account As Integer = NewAccount(), folder As String = NewFolder(), org As String = account & "-01", clients As New Clients()
        Dim nu As String = AddClient(account, 1, "Nu Corp", "N10", folder)
        Dim xi As String = AddClient(account, 1, "Xi Corp", "N20", folder)
        AddClient(account, 1, "Omicron", "O30", folder)
        AddClient(account, 2, "Nu Other", "N40", folder)
        ' The query entity carries the search criteria: ClientID "N" with an empty name, and an
        ' empty GUID.
        Dim query As New ClientDocumentEntity With {.ClientID = "N", .Name1 = "", .ClientGUID = Guid.Empty.ToString()}
        ' Client IDs N10 and N20 begin with "N"; N40 does too but is in office 2.
        Assert.Equal({"Nu Corp", "Xi Corp"}, Names(clients.GetClientList(org, 1, query, SearchTypes.BeginsWith, "tester")))
        query.ClientID = "0"
        query.Name1 = "corp"
        ' Both fields must match: O30 contains "0" but "Omicron" lacks "corp", so it is left out,
        ' while N10 and N20 satisfy both.
        Assert.Equal({"Nu Corp", "Xi Corp"}, Names(clients.GetClientList(org, 1, query, SearchTypes.Contains, "tester")))
        query.ClientID = ""
        query.Name1 = ""
        ' With OrganizationCode and empty criteria, all three office 1 clients of the organization
        ' come back.
        Assert.Equal({"Nu Corp", "Omicron", "Xi Corp"}, Names(clients.GetClientList(org, 1, query, SearchTypes.OrganizationCode, "tester", "")))
        ' The last argument is a comma-separated list of client GUIDs to leave out, which here
        ' leaves only Omicron.
        Assert.Equal({"Omicron"}, Names(clients.GetClientList(org, 1, query, SearchTypes.OrganizationCode, "tester", nu & "," & xi)))
    End Sub

    ''' <summary>Needs spDOC_ClientGroupInsert/Update of the client group procedures (database/03_client_group.sql).</summary>
    <Fact>
    Public Sub AddWithGroupGuidJoinsGroupAndGroupListHoldsOnlyMembers()
        Dim account As Integer = NewAccount(), folder As String = NewFolder(), org As String = account & "-01", clients As New Clients()
        Dim group As New ClientGroupEntity With {.Name = "Group " & account, .AccountID = account, .OrganizationCode = org, .OfficeID = 1}
        group.ClientGroupGUID = New ClientGroup().Add(group, "tester")
        ' Lambda joins the group through this Add overload that takes the group entity; Mu is
        ' added without one and must not be listed.
        clients.Add(NewClient(account, "Lambda", "L1"), NewDocument(account, 1, folder), group, False, "tester")
        AddClient(account, 1, "Mu", "M1", folder)
        Assert.Equal({"Lambda"}, Names(clients.GetClientList(org, 1, group.ClientGroupGUID, "tester")))
    End Sub

    <Fact>
    Public Sub GetClientListOfOfficeHonoursProjectFilter()
        ' The office is a random number too, so the office-wide lookups below see only this test's
        ' two clients.
        Dim account As Integer = NewAccount(), office As Integer = NewAccount(), folder As String = NewFolder(), clients As New Clients()
        Dim project As String = AddClient(account, office, "Pi", "P1", folder)
        Dim plain As String = AddClient(account, office, "Rho", "R1", folder)
        RunSql("update document_client set is_project = true where client_guid = :'g'", "g", project)
        ' This overload answers with text, and the checks only look for each client's GUID within
        ' it.
        Dim all As String = clients.GetClientList(office, False)
        Assert.True(all.Contains(project) AndAlso all.Contains(plain), all)
        Dim projects As String = clients.GetClientList(office, True)
        Assert.True(projects.Contains(project) AndAlso Not projects.Contains(plain), projects)
        ' An office with no clients gives Nothing rather than empty text.
        Assert.Null(clients.GetClientList(NewAccount(), False))
    End Sub

    <Fact>
    Public Sub GetClientListByLastUpdatedDateGivesClientsChangedSince()
        Dim account As Integer = NewAccount(), office As Integer = NewAccount(), folder As String = NewFolder(), clients As New Clients()
        Dim sigma As String = AddClient(account, office, "Sigma", "S1", folder)
        Dim tau As String = AddClient(account, office, "Tau", "T1", folder)
        ' A cutoff one day back takes in both new clients; one day ahead gives empty text.
        Dim text As String = clients.GetClientListByLastUpdatedDate(office, Date.Now.AddDays(-1)).ToString()
        Assert.True(text.Contains(sigma) AndAlso text.Contains(tau), text)
        Assert.Equal("", clients.GetClientListByLastUpdatedDate(office, Date.Now.AddDays(1)).ToString())
    End Sub

    <Fact>
    Public Sub GetClientTypesCountriesAndStatesOfACountry()
        Dim key As Integer = NewAccount(), clients As New Clients()
        ' The random key makes the type key and both country keys unique, so Contains finds this
        ' run's rows among those of earlier runs.
        RunSql("insert into client_type values (:'k', :'d'); insert into country values (:'c1', 'Upsilon'), (:'c2', 'Phi');" &
               "insert into state_province values (:'c1', 'S1', 'Chi'), (:'c2', 'S2', 'Psi')", "k", key, "d", "Type " & key, "c1", "A" & key, "c2", "B" & key)
        Assert.Contains(clients.GetClientTypeEntity(), Function(t) t.ClientTypeKey = key AndAlso t.Description = "Type " & key)
        Assert.Contains(clients.GetCountryList(), Function(c) c.CountryKey = "A" & key AndAlso c.CountryName = "Upsilon")
        ' Only the state of country "A" & key is returned, not the one of "B" & key.
        Assert.Equal({"S1:Chi"}, clients.GetStateProvinceList("A" & key).Select(Function(s) s.StateKey & ":" & s.StateName))
    End Sub

    <Fact>
    Public Sub AddClientDirectoryEntriesComeBackWithCaseWareFilter()
        Dim guid As String = AddClient(NewAccount(), 1, "Phi", "F1", NewFolder()), clients As New Clients()
        clients.AddClientDirectory(New ClientFolderEntity With {.ClientGUID = guid, .DirectoryName = "Audit\Work", .IsCaseware = True})
        clients.AddClientDirectory(New ClientFolderEntity With {.ClientGUID = guid, .DirectoryName = "Letters"})
        ' With 0, every entry comes back in the order added, with its IsCaseware flag; with 1,
        ' only the flagged ones come back.
        Assert.Equal({"Audit\Work:True", "Letters:False"}, clients.GetClientDirectoryTemplate(guid, 0).Select(Function(d) d.DirectoryName & ":" & d.IsCaseware))
        Assert.Equal({"Audit\Work"}, clients.GetClientDirectoryTemplate(guid, 1).Select(Function(d) d.DirectoryName))
    End Sub

    <Fact>
    Public Sub GetClientsCountTemplateFillsByRefArguments()
        Dim account As Integer = NewAccount(), office As Integer = NewAccount(), folder As String = NewFolder(), org As String = account & "-01", clients As New Clients()
        RunSql("insert into directory_template (organization_code, template_name, is_default) values (:'org', 'Standard', true)", "org", org)
        AddClient(account, office, "Chi", "C1", folder)
        AddClient(account, office, "Psi", "C2", folder)
        ' Preset to -1 and Nothing so the asserts show that the ByRef arguments were overwritten.
        Dim count As Integer = -1, template As String = Nothing
        clients.GetClientsCountTemplate(office, org, count, template)
        Assert.Equal({"2", "Standard"}, {CStr(count), template})
        ' The same office under another organization code gives 0 and empty text, not Nothing, so
        ' count and template both depend on the organization.
        clients.GetClientsCountTemplate(office, account & "-02", count, template)
        Assert.Equal({"0", ""}, {CStr(count), template})
    End Sub

    <Fact>
    Public Sub GetClientGroupListMatchesNameSearchOrAll()
        Dim account As Integer = NewAccount(), folder As String = NewFolder(), org As String = account & "-01", clients As New Clients()
        AddClient(account, 1, "Alpha Smith", "A1", folder)
        AddClient(account, 1, "Beta Smith", "A2", folder)
        AddClient(account, 1, "Alphabet", "A3", folder)
        ' The search type is passed as text here; "alpha" still matches "Alpha Smith" and
        ' "Alphabet", so case is ignored.
        Assert.Equal({"Alpha Smith", "Alphabet"}, Names(clients.GetClientGroupList(account, org, 1, "alpha", "BeginsWith", "tester")))
        Assert.Equal({"Alpha Smith", "Beta Smith"}, Names(clients.GetClientGroupList(account, org, 1, "Smith", "Contains", "tester")))
        ' Empty search text returns all three clients of the office.
        Assert.Equal(3, clients.GetClientGroupList(account, org, 1, "", "Contains", "tester").Count)
    End Sub

End Class
