''' <summary>Jobs of RelatedClient, on client records the test makes.</summary>
Public Class RelatedClientTests

    ''' <summary>
    ''' Only key columns are set; every row shares client_id 'R1', so only the GUID tells the rows
    ''' apart.
    ''' </summary>
    Private Shared Function NewClientRow() As String
        Dim clientGuid As String = Guid.NewGuid().ToString()
        RunSql("insert into client (client_guid, account_id, client_id, name1) values (:'guid', 1, 'R1', 'Related')", "guid", clientGuid)
        Return clientGuid
    End Function

    Private Shared Function Entry(ByVal client As String, ByVal related As String, ByVal relationship As String) As RelatedClientEntity
        Return New RelatedClientEntity() With {.ClientGUID = client, .RelatedClientGUID = related, .Relationship = relationship}
    End Function

    Private Shared Function Describe(ByVal list As RelatedClientList) As String()
        ' Sorting the "client related relationship" strings makes comparisons independent of the
        ' order in which the list returns rows.
        Return list.Select(Function(r) r.ClientGUID & " " & r.RelatedClientGUID & " " & r.Relationship).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub AddUpdateListAndDelete()
        Dim client As String = NewClientRow(), spouse As String = NewClientRow(), child As String = NewClientRow()
        Dim related As New RelatedClient()
        related.Add(New RelatedClientList() From {Entry(client, spouse, "Spouse"), Entry(client, child, "Child")}, "tester")
        Assert.Equal({client & " " & spouse & " Spouse", client & " " & child & " Child"}.OrderBy(Function(s) s),
                     Describe(related.GetRelatedClientList(client, "tester")))

        ' Updating only the child entry changes that relationship and leaves the spouse entry as
        ' it was.
        related.Update(New RelatedClientList() From {Entry(client, child, "Dependant")}, "tester")
        Assert.Equal({client & " " & spouse & " Spouse", client & " " & child & " Dependant"}.OrderBy(Function(s) s),
                     Describe(related.GetRelatedClientList(client, "tester")))

        ' Deleting by the client GUID removes all of that client's relations.
        related.Delete(New Guid(client), "tester")
        Assert.Empty(related.GetRelatedClientList(client, "tester"))
    End Sub

End Class
