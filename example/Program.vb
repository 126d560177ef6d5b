''' <summary>
''' The calling program's part: adds a client group, adds a client into it and lists the
''' group's clients. The argument is the folder that receives the client's documents.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Const userID As String = "example"
        Const organizationCode As String = "1-01"
        Const officeID As Integer = 1
        ' The stamp, to the millisecond, keeps the group name, client name and client ID different
        ' between runs; for example, 14:05:09.123 gives 140509123 and client ID EX140509123.
        Dim stamp As String = DateTime.Now.ToString("HHmmssfff")

        Dim group As New ClientGroupEntity()
        group.Name = "Example group " & stamp
        group.AccountID = 1
        group.OrganizationCode = organizationCode
        group.OfficeID = officeID
        ' The GUID that ClientGroup.Add returns is kept on the entity, because the later Clients
        ' calls pass both group and group.ClientGroupGUID.
        group.ClientGroupGUID = New ClientGroup().Add(group, userID)

        Dim client As New ClientEntity()
        client.AccountID = 1
        client.commonInfo = New ClientCommonInfoEntity()
        client.commonInfo.Name1 = "Example client " & stamp
        client.commonInfo.PrimaryEmail = "client@example.com"
        client.commonInfo.id = New ClientIdEntity()
        client.commonInfo.id.NewId = "EX" & stamp

        Dim document As New ClientDocumentEntity()
        document.OrganizationCode = organizationCode
        document.OfficeID = officeID
        ' args(0) is required; with no argument this line throws IndexOutOfRangeException.
        document.DocumentPath = args(0)
        document.MELRILIXClientID = ""
        document.MELRILIXClientIDList = New MELRILIXClientIDEntityList()
        document.Memo = New ClientMemoEntity()
        document.udfList = New UDFValueEntityList()
        Call New Clients().Add(client, document, group, False, userID)

        ' Lists by the same organization code, office ID and group GUID that were used to add the
        ' group and the client.
        For Each member As ClientDocumentEntity In New Clients().GetClientList(organizationCode, officeID, group.ClientGroupGUID, userID)
            Console.WriteLine("{0}  {1}  {2}", member.ClientID, member.Name1, member.DocumentPath)
        Next
    End Sub

End Module
