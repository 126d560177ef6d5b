''' <summary>Jobs of ClientGroup, each on an account and organization of its own.</summary>
Public Class ClientGroupTests

    ''' <summary>
    ''' One shared generator, since Random instances created moments apart can share a time-based
    ''' seed and hand out the same account numbers.
    ''' </summary>
    Private Shared ReadOnly Numbers As New Random()

    Private Shared Function NewAccount() As Integer
        ' Accounts start at 1000000, so each test's groups sit in an account of their own and
        ' lookups by account see only them.
        Return Numbers.Next(1000000, Integer.MaxValue)
    End Function

    Private Shared Function NewGroup(ByVal name As String, ByVal account As Integer, ByVal org As String, ByVal office As Integer) As ClientGroupEntity
        Return New ClientGroupEntity() With {.Name = name, .AccountID = account, .OrganizationCode = org, .OfficeID = office}
    End Function

    ''' <summary>A client record for a group member; no public job of ClientGroup creates clients.</summary>
    Private Shared Function NewClientRow(ByVal account As Integer) As String
        ' The member's client row is inserted directly; RunSql takes the SQL followed by name,
        ' value pairs for its :'name' placeholders.
        Dim clientGuid As String = Guid.NewGuid().ToString()
        RunSql("insert into client (client_guid, account_id, client_id, name1) values (:'guid', :'account', 'M1', 'Member')",
               "guid", clientGuid, "account", account)
        Return clientGuid
    End Function

    Private Shared Function Names(ByVal groups As ClientGroupList) As String()
        Return groups.Select(Function(g) g.Name).ToArray()
    End Function

    <Fact>
    Public Sub AddRefusesDuplicateNameInAccount()
        Dim account As Integer = NewAccount()
        Dim groups As New ClientGroup()
        Dim groupGuid As String = groups.Add(NewGroup("Partners", account, "ORG", 1), "tester")
        Assert.True(Guid.TryParse(groupGuid, Nothing), groupGuid)

        ' A second group of the same name in the same account is refused, and the account still
        ' lists only the first group's GUID.
        Dim ex = Assert.Throws(Of DocumentException)(Function() groups.Add(NewGroup("Partners", account, "ORG", 1), "tester"))
        Assert.Equal("Client group name already exists.", ex.Message)
        Assert.Equal({groupGuid}, groups.GetClientGroupList(account, "tester").Select(Function(g) g.ClientGroupGUID))

        Assert.True(groups.ClientGroupNameExists("Partners", Nothing, account))
        Assert.False(groups.ClientGroupNameExists("Suppliers", Nothing, account))
        ' The second argument is a GUID to leave out, so checking a group's own name against
        ' itself gives False.
        Assert.False(groups.ClientGroupNameExists("Partners", groupGuid, account))
    End Sub

    <Fact>
    Public Sub UpdateAddsMembersAndDeleteRemovesGroup()
        Dim account As Integer = NewAccount()
        Dim groups As New ClientGroup()
        Dim group As ClientGroupEntity = NewGroup("Family", account, "ORG", 1)
        ' Kept on the entity because Update and the member rows built below refer to the group by
        ' this GUID.
        group.ClientGroupGUID = groups.Add(group, "tester")

        Dim members() As String = {NewClientRow(account), NewClientRow(account)}
        group.Name = "Family Smith"
        group.GroupMemberList = New ClientGroupMemberList()
        For Each member As String In members
            group.GroupMemberList.Add(New ClientGroupMemberEntity() With {.ClientGUID = member, .ClientGroupGUID = group.ClientGroupGUID, .RowState = RowState.Insert})
        Next
        ' Only entries marked Insert are new members.
        group.GroupMemberList.Add(New ClientGroupMemberEntity() With {.ClientGUID = NewClientRow(account), .ClientGroupGUID = group.ClientGroupGUID, .RowState = RowState.Modified})
        groups.Update(group, "tester")

        Dim info As ClientGroupEntity = groups.GetClientGroupInfo(group.ClientGroupGUID, account, "tester")
        Assert.Equal(group.ClientGroupGUID, info.ClientGroupGUID)
        Assert.Equal("Family Smith", info.Name)
        ' Only the two members marked Insert come back; both sides are sorted since member order
        ' is not what is checked.
        Assert.Equal(members.OrderBy(Function(m) m), info.GroupMemberList.Select(Function(m) m.ClientGUID).OrderBy(Function(m) m))

        Assert.True(groups.Delete(group.ClientGroupGUID, "tester"))
        Assert.Empty(groups.GetClientGroupList(account, "tester"))
    End Sub

    <Fact>
    Public Sub GetClientGroupListReturnsOnlyMatchingGroups()
        Dim account As Integer = NewAccount()
        ' "O" plus 12 hex digits gives an organization code no other test uses, so the
        ' organization and office lookup sees only these groups.
        Dim org As String = "O" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim groups As New ClientGroup()
        groups.Add(NewGroup("North Office", account, org, 1), "tester")
        groups.Add(NewGroup("Office North", account, org, 2), "tester")
        groups.Add(NewGroup("Northwind", NewAccount(), org & "X", 1), "tester")

        Assert.Equal({"North Office"}, Names(groups.GetClientGroupList(org, 1, "tester")))
        Assert.Equal({"North Office", "Office North"}, Names(groups.GetClientGroupList(account, "tester")))
        ' BeginsWith "North" keeps "North Office" and drops "Office North"; Contains keeps both;
        ' "Northwind" is in another account, so no lookup returns it.
        Assert.Equal({"North Office"}, Names(groups.GetClientGroupList(account, "North", SearchTypes.BeginsWith, "tester")))
        Assert.Equal({"North Office", "Office North"}, Names(groups.GetClientGroupList(account, "North", SearchTypes.Contains, "tester")))
    End Sub

    <Fact>
    Public Sub DeleteWrapsMalformedGuid()
        ' An unparsable GUID surfaces as an ApplicationException with a fixed message, with the
        ' FormatException kept as its inner exception.
        Dim ex = Assert.Throws(Of ApplicationException)(Function() New ClientGroup().Delete("not-a-guid", "tester"))
        Assert.Equal("Client Group Delete Failed.", ex.Message)
        Assert.IsType(Of FormatException)(ex.InnerException)
    End Sub

End Class
