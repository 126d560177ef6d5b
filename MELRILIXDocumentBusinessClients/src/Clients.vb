' Business-layer component for client records that runs inside a COM+ transaction. Each public
' method creates a ClientDALC, hands the data work to it, votes with ContextUtil.SetComplete on
' success or SetAbort on failure, logs errors through a DMSLogger and rethrows. Add and Update
' validate first: required name and ID, forbidden path characters, email format, duplicate client
' IDs, and duplicate or conflicting tax client IDs, checked inside the submitted list and through
' ClientIDExists and MELRILIXClientIDExists. After the data call they create or rename the
' client's folders on disk, and Delete recreates folders it removed when a later step fails. The
' ClientDL and DMSLog fields are shared across calls, so Add and Update create their own data
' object only after the checking calls have run.
Imports System.EnterpriseServices
Imports System.Text
Imports MELRILIX.Document.DAL.ClientDAL
Imports MELRILIX.Document.Entity.Client
Imports MELRILIX.Document.Entity.Admin
Imports MELRILIX.Document.Logging
Imports MELRILIX.Document.Business.Organization
Imports MELRILIX.Document.Entity.Organization

''' <summary>
''' Every call needs a COM+ transaction at read-committed isolation. Each public method votes on it
''' with ContextUtil.SetComplete when its work finishes and with ContextUtil.SetAbort in its catch
''' blocks, so a failure in any step of Add, Update or Delete votes the data work down. Folder
''' changes on disk are separate calls made after the data call, which is why Delete puts back its
''' own folder deletions in its catch blocks.
''' </summary>
<Serializable(), Transaction(TransactionOption.Required, Isolation:=TransactionIsolationLevel.ReadCommitted)> _
Public Class Clients
    Inherits ServicedComponent
    ''' <summary>
    ''' Shared by all methods. ClientIDExists, MELRILIXClientIDExists and the other public calls
    ''' set it to Nothing in their Finally blocks, so a caller must create it again after
    ''' calling any of them.
    ''' </summary>
    Private ClientDL As ClientDALC
    ''' <summary>
    ''' Logger shared by the catch blocks. Each catch builds a new DMSLogger for the Clients type
    ''' before logging, and most Finally blocks set the field back to Nothing, so no logger carries
    ''' over from one call to the next.
    ''' </summary>
    Private DMSLog As DMSLogger

    ''' <summary>
    ''' Adds a client folder record through its own local ClientDALC, so the shared ClientDL field
    ''' is left alone. Any failure, DocumentException included, reaches the caller wrapped in an
    ''' ApplicationException after the abort vote and the log entry.
    ''' </summary>
    Public Sub AddClientDirectory(ByVal ClientFolderData As ClientFolderEntity)
        Dim ClientDAC As ClientDALC = Nothing
        Try
            ClientDAC = New ClientDALC()
            ClientDAC.AddClientDirectory(ClientFolderData)
            ContextUtil.SetComplete()
        Catch ex As Exception
            ' Unlike the other methods, this one logs through a local DMSLogger rather than the
            ' DMSLog field.
            Dim Logger As DMSLogger
            ContextUtil.SetAbort()
            Logger = New DMSLogger(GetType(Clients))
            Logger.LogError(ex.Message, ex)
            Throw New ApplicationException("Error Occured while adding Client Directory,", ex)
        Finally
            ClientDAC = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Results come back through the ByRef parameters; the return value is True once they are
    ''' filled.
    ''' </summary>
    Public Function GetClientsCountTemplate(ByVal officeID As Integer, ByVal organizationCode As String, ByRef clientCount As Integer, ByRef organizationTemplate As String) As Boolean
        Try
            ClientDL = New ClientDALC
            ' The data layer fills clientCount and organizationTemplate through the ByRef
            ' arguments, which pass straight through to the caller's variables. Its Boolean result
            ' becomes this function's return value.
            GetClientsCountTemplate = ClientDL.GetClientsCountTemplate(officeID, organizationCode, clientCount, organizationTemplate)
            ContextUtil.SetComplete()
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            ' DocumentException, the type this class throws for validation messages, is passed on
            ' unchanged so the caller sees its own message. Other exceptions are wrapped below
            ' with a generic one.
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("Get Clients Template Failed.", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Creates a client in a fixed order. It validates the name, ID and email, rejects an ID that
    ''' ClientIDExists reports, chooses a default tax client ID, and rejects duplicate or
    ''' conflicting tax client IDs in the list and those MELRILIXClientIDExists returns. Then it
    ''' inserts through the data layer and creates the client folder and, when CaseWare is True, the
    ''' unmanaged folders. Every check runs before the insert. Returns the string the data layer's
    ''' Add gives back, which the group overload stores as the new client's GUID.
    ''' </summary>
    Public Function Add(ByVal ClientData As ClientEntity, ByVal ClientDocumentData As ClientDocumentEntity, ByVal UserID As String, ByVal CaseWare As Boolean) As String
        Dim i As Integer
        Dim Count As Integer
        Dim ExtendedFolderPath As String
        Dim ClientUnmanagedFolderPath As String
        Dim Folder As String() = Nothing
        Dim CasewareFolder As String
        Dim DirName As String = String.Empty
        Dim MELRILIXClientID As String
        Dim MELRILIXClientIDList As MELRILIXClientIDEntityList
        Dim countTemp As Integer
        Dim PfxClientId As Boolean
        Dim BothClientId As Boolean
        Dim GfxClientId As Boolean
        Dim taxtype As String
        Dim sysDefTaxTypeCode As String
        Dim sysDefTaxType As String
        Dim objOrgConfig As OrganizationConfiguration
        Dim objOrgconfigEntity As OrganizationConfigurationEntity
        Dim objOrgconfiglist As OrganizationConfigurationList
        Dim clientAddReturnValue As String

        Try
            ' Created on every call, though only the default tax ID step below uses them.
            objOrgConfig = New OrganizationConfiguration()
            objOrgconfiglist = New OrganizationConfigurationList()
            'Validate the client detail before the add
            If ClientData.commonInfo.Name1 Is Nothing OrElse ClientData.commonInfo.Name1.Trim.Trim("."c) = String.Empty Then
                ' Name and ID are checked for Nothing or blank before anything trims them,
                ' because the trims below would fail on Nothing. A value of periods alone
                ' counts as blank, as the trims below would leave nothing of it.
                Throw New DocumentException("Client Name is a required field.")
            End If

            If ClientData.commonInfo.id.NewId Is Nothing OrElse ClientData.commonInfo.id.NewId.Trim.Trim("."c) = String.Empty Then
                Throw New DocumentException("Client ID is a required field.")
            End If
            ' Only a value that ends in a period is rewritten, and then spaces and periods go from
            ' both ends: ' .AB1. ' trims to '.AB1.' and then to 'AB1'. A value that does not end
            ' in a period keeps any spaces around it. The name below follows the same rule.
            If ClientData.commonInfo.id.NewId.Trim.EndsWith(".") Then
                ClientData.commonInfo.id.NewId = ClientData.commonInfo.id.NewId.Trim().Trim("."c)
            End If
            If ClientData.commonInfo.Name1.Trim.EndsWith(".") Then
                ClientData.commonInfo.Name1 = ClientData.commonInfo.Name1.Trim.Trim("."c)
            End If
            'Check existing \ / : * ? < > |
            checkSpecialCharacter(ClientData.commonInfo.id.NewId, "Client ID")
            ' Both values are checked after the period trimming above, so a trailing period never
            ' reaches this check. A Client ID of 'AB/12' fails here with the message listing the
            ' forbidden characters.
            checkSpecialCharacter(ClientData.commonInfo.Name1, "Client Name")

            ' In Visual Basic a Nothing string compares equal to String.Empty, so a missing email
            ' skips validation just as a blank one does. Only a non-empty address is checked.
            If ClientData.commonInfo.PrimaryEmail <> String.Empty Then
                If Not IsValidEmail(ClientData.commonInfo.PrimaryEmail) Then
                    Throw New DocumentException("Please enter a valid email address.")
                End If
            End If

            ' Add passes Nothing as the client GUID, while Update passes the client's own GUID.
            ' ClientIDExists clears ClientDL in its Finally block.
            If ClientIDExists(ClientData.commonInfo.id.NewId, Nothing, ClientData.AccountID, UserID) Then
                Throw New DocumentException("Client ID Already Exists.")
            End If

            'if there is any error will throw from here
            If Not ClientDocumentData.MELRILIXClientIDList Is Nothing _
                AndAlso ClientDocumentData.MELRILIXClientIDList.Count > 0 _
                AndAlso ClientDocumentData.MELRILIXClientID = String.Empty Then
                ' A default tax client ID is chosen only when the list has entries and none was
                ' supplied, and Nothing also counts as empty in that comparison. The
                ' organization's SysDefTaxType setting is fetched and mapped to a tax type code.
                ' The first list entry with that code becomes the default and is flagged as such.
                objOrgconfigEntity = New OrganizationConfigurationEntity
                objOrgconfigEntity.OrganizationCode = ClientDocumentData.OrganizationCode
                objOrgconfigEntity.ConfigurationName = "SysDefTaxType"
                objOrgconfiglist.Add(objOrgconfigEntity)
                objOrgconfiglist = objOrgConfig.GetOrganizationConfiguration(objOrgconfiglist)
                ' GetOrganizationConfiguration takes the request list and returns a list with
                ' values filled in. The entry named SysDefTaxType supplies the setting mapped
                ' below.
                sysDefTaxType = objOrgconfiglist.FindEntityByConfigName("SysDefTaxType").ConfigurationValue
                If (sysDefTaxType <> String.Empty) Then
                    ' Any value other than the three listed keeps the code 'P'. For example 'Gfx
                    ' Tax' gives 'G', so the first entry whose TaxType is exactly 'G' is picked
                    ' and the loop stops there.
                    sysDefTaxTypeCode = "P"
                    Select Case sysDefTaxType
                        Case "Pfx Tax"
                            sysDefTaxTypeCode = "P"

                        Case "Gfx Tax"
                            sysDefTaxTypeCode = "G"

                        Case "Pfx and Gfx Tax"
                            sysDefTaxTypeCode = "B"
                    End Select
                    For i = 0 To ClientDocumentData.MELRILIXClientIDList.Count - 1
                        If ClientDocumentData.MELRILIXClientIDList(i).TaxType = sysDefTaxTypeCode Then
                            ClientDocumentData.MELRILIXClientID = ClientDocumentData.MELRILIXClientIDList(i).MELRILIXClientID
                            ClientDocumentData.MELRILIXClientIDList(i).DefaultMELRILIXClientID = True
                            Exit For
                        End If
                    Next
                End If
                ' Fallback for when the setting was empty or no entry had the mapped code: the
                ' first list entry becomes the default. With entries of types 'G' and 'B' and a
                ' 'Pfx Tax' setting, nothing matches 'P', so entry 0 is used.
                If (ClientDocumentData.MELRILIXClientID = String.Empty) Then
                    ClientDocumentData.MELRILIXClientID = ClientDocumentData.MELRILIXClientIDList(0).MELRILIXClientID
                    ClientDocumentData.MELRILIXClientIDList(0).DefaultMELRILIXClientID = True
                End If
            End If

            ' Checks the submitted list against itself. For each entry i, the inner loop scans
            ' only the entries whose RowState is Insert. Two such entries with the same ID and
            ' type raise 'Tax Client ID Already Exists.'. An ID that appears with type 'B' and
            ' also with 'P' or 'G' is rejected too. Example: ('100','P') and ('100','B'), both
            ' inserts, set the P and B flags and throw, while ('100','P') and ('100','G') pass.
            If Not ClientDocumentData.MELRILIXClientIDList Is Nothing _
                AndAlso ClientDocumentData.MELRILIXClientIDList.Count > 0 Then
                For i = 0 To ClientDocumentData.MELRILIXClientIDList.Count - 1
                    MELRILIXClientID = ClientDocumentData.MELRILIXClientIDList(i).MELRILIXClientID
                    taxtype = ClientDocumentData.MELRILIXClientIDList(i).TaxType
                    For Count = 0 To ClientDocumentData.MELRILIXClientIDList.Count - 1
                        If ClientDocumentData.MELRILIXClientIDList(Count).RowState = RowState.Insert Then
                            If Trim(ClientDocumentData.MELRILIXClientIDList(Count).MELRILIXClientID) = MELRILIXClientID And Trim(ClientDocumentData.MELRILIXClientIDList(Count).TaxType) = taxtype Then
                                countTemp = countTemp + 1
                                ' countTemp counts the insert rows that match entry i in both ID
                                ' and type. A count of 2 means at least two insert rows share that
                                ' pair.
                                If countTemp >= 2 Then
                                    Throw New DocumentException("Tax Client ID Already Exists.")
                                End If
                            End If
                            If MELRILIXClientID IsNot Nothing Or MELRILIXClientID <> String.Empty Then
                                If Trim(ClientDocumentData.MELRILIXClientIDList(Count).MELRILIXClientID) = MELRILIXClientID And Trim(ClientDocumentData.MELRILIXClientIDList(Count).TaxType) = "P" Then
                                    PfxClientId = True
                                End If
                                If Trim(ClientDocumentData.MELRILIXClientIDList(Count).MELRILIXClientID) = MELRILIXClientID And Trim(ClientDocumentData.MELRILIXClientIDList(Count).TaxType) = "B" Then
                                    BothClientId = True
                                End If

                                If Trim(ClientDocumentData.MELRILIXClientIDList(Count).MELRILIXClientID) = MELRILIXClientID And Trim(ClientDocumentData.MELRILIXClientIDList(Count).TaxType) = "G" Then
                                    GfxClientId = True
                                End If
                                ' And binds tighter than Or, so this reads (P and B) or (G and B).
                                ' A 'B' entry for an ID may not sit beside a 'P' or 'G' entry for
                                ' the same ID.
                                If PfxClientId And BothClientId Or GfxClientId And BothClientId Then
                                    Throw New DocumentException("Tax Client ID Already Exists.")
                                End If
                            End If
                        End If
                    Next Count
                    ' The counter and flags belong to one outer entry and are cleared before the
                    ' next, so matches for different IDs never add up.
                    countTemp = 0
                    PfxClientId = False
                    BothClientId = False
                    GfxClientId = False
                Next i
            End If

            ' Checks the submitted tax IDs through the data layer; any entries returned make the
            ' add fail before anything is written. This call also clears ClientDL in its Finally
            ' block.
            MELRILIXClientIDList = MELRILIXClientIDExists(ClientDocumentData.MELRILIXClientIDList, ClientData.AccountID, UserID)
            If Not MELRILIXClientIDList Is Nothing AndAlso MELRILIXClientIDList.Count > 0 Then
                Throw New DocumentException("Tax Client ID Already Exists.")
            End If

            ' The data layer gets an empty string rather than Nothing when no default tax client
            ' ID was set or chosen.
            If ClientDocumentData.MELRILIXClientID Is Nothing Then
                ClientDocumentData.MELRILIXClientID = ""
            End If

            ' Created only after ClientIDExists and MELRILIXClientIDExists have run, because
            ' their Finally blocks set ClientDL to Nothing.
            ClientDL = New ClientDALC()

            'Perform the add
            clientAddReturnValue = ClientDL.Add(ClientData, ClientDocumentData, UserID, CaseWare)

            'Create Directory With Client Name And Client ID Concatenated
            ExtendedFolderPath = ClientDocumentData.DocumentPath
            'Change for DMS-892
            CreateClientLevelFolder(ExtendedFolderPath)

            'Create Directory With Client ID Concatenated To Unmanageddocs Folder 
            If CaseWare Then
                ' With CaseWare True, the unmanaged folders come from the directory template.
                ' GetCasewareFolder returns the names of its flagged entries joined with '*', and
                ' each becomes a folder under UnmanagedPath. If no entry is flagged, UnmanagedPath
                ' itself is created instead. With CaseWare False no unmanaged folder is created.
                ' The client-level folder from DocumentPath was already created just before this,
                ' whatever the flag.
                CasewareFolder = GetCasewareFolder(ClientDocumentData.DirectoryTemplateKey, UserID)
                If Not CasewareFolder Is Nothing AndAlso Not CasewareFolder = "" Then
                    ' Example: 'Tax*Audit\Work*Letters' splits into 'Tax', 'Audit\Work' and
                    ' 'Letters', giving UnmanagedPath\Tax, UnmanagedPath\Audit\Work and
                    ' UnmanagedPath\Letters.
                    Folder = CasewareFolder.Split("*"c)
                    For i = 0 To Folder.Length - 1
                        ' An empty segment, such as one from two '*' in a row, equals Nothing in
                        ' Visual Basic and is skipped.
                        If Folder(i) = Nothing Then
                            Continue For
                        End If
                        ' A segment with a backslash past its first character is split on '\' and
                        ' joined again with a trailing '\', which the next step removes, so
                        ' 'Audit\Work' comes out unchanged. A segment whose only backslash is at
                        ' index 0 takes the else branch and is used as it is.
                        If Folder(i).LastIndexOf("\") > 0 Then
                            For Count = 0 To Folder(i).Split("\"c).Length - 1
                                DirName = DirName + Folder(i).Split("\"c)(Count) + "\"
                            Next Count
                            DirName = DirName.Substring(0, DirName.Length - 1)
                            ClientUnmanagedFolderPath = ClientDocumentData.UnmanagedPath + "\" + DirName
                            'Change for DMS-892
                            CreateUnmanagedFolder(ClientUnmanagedFolderPath)
                            ' DirName is built by concatenation, so it must be cleared before the
                            ' next segment or the names would run together.
                            DirName = ""
                        Else
                            DirName = Folder(i)
                            ClientUnmanagedFolderPath = ClientDocumentData.UnmanagedPath + "\" + DirName
                            'Change for DMS-892
                            CreateUnmanagedFolder(ClientUnmanagedFolderPath)
                            DirName = ""
                        End If
                    Next
                Else
                    ' No template entry is flagged, so the unmanaged path itself is created and
                    ' the client still gets that folder.
                    ClientUnmanagedFolderPath = ClientDocumentData.UnmanagedPath
                    CreateUnmanagedFolder(ClientUnmanagedFolderPath)
                End If
            End If

            ' Reached only when every folder call succeeded. A folder failure throws into the
            ' catch below, which votes to abort the transaction the insert ran in.
            ContextUtil.SetComplete()
            Return clientAddReturnValue
        Catch ObjEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(ObjEx.Message, ObjEx)
            ' Validation failures are logged and rethrown unchanged so the caller can show the
            ' message.
            Throw ObjEx
        Catch Err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(Err.Message, Err)
            ' Any other failure is wrapped with the generic 'Client creation failed.' message, and
            ' the original is kept as the inner exception.
            Throw New ApplicationException("Client creation failed.", Err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    'Changed For DMS-892
    Private Sub CreateClientLevelFolder(ByVal FolderPath As String)
        ' Creates one folder if it does not exist yet, so an existing folder is not an error. Add
        ' uses it for the client folder, and Delete uses it to put back folders it removed. It
        ' logs and rethrows but casts no transaction vote; the public caller's catch block does
        ' that.
        Dim winfolder As FileIO.WinFolder = Nothing
        ' A Nothing or blank path returns at once, so callers can pass paths the data layer left
        ' empty.
        If FolderPath Is Nothing Then Return
        If FolderPath.Trim = String.Empty Then Return
        Try
            winfolder = New FileIO.WinFolder
            If Not winfolder.Exists(FolderPath) Then
                winfolder.Create(FolderPath)
            End If
        Catch objEx As DocumentException
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch ex As Exception
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(ex.Message, ex)
            Throw New System.ApplicationException("Client Level Folder Creation Failed.", ex)
        Finally
            If Not IsNothing(winfolder) Then
                winfolder = Nothing
            End If

            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as CreateClientLevelFolder, used for unmanaged folders; only the wrapping message
    ''' differs.
    ''' </summary>
    Private Sub CreateUnmanagedFolder(ByVal UnmanagedFolderPath As String)
        Dim winfolder As FileIO.WinFolder = Nothing
        If UnmanagedFolderPath Is Nothing Then Return
        If UnmanagedFolderPath.Trim = String.Empty Then Return
        Try
            winfolder = New FileIO.WinFolder
            If Not winfolder.Exists(UnmanagedFolderPath) Then
                winfolder.Create(UnmanagedFolderPath)
            End If
        Catch objEx As DocumentException
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch ex As Exception
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(ex.Message, ex)
            Throw New System.ApplicationException("Extended Folder Creation Failed.", ex)
        Finally
            If Not IsNothing(winfolder) Then
                winfolder = Nothing
            End If

            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a '*'-separated list of the directory names in the template whose IsCaseware flag is
    ''' set, for example 'Tax*Letters'. An empty template, or one with no flagged entries, gives an
    ''' empty string.
    ''' </summary>
    Private Function GetCasewareFolder(ByVal DirTempCode As Integer, ByVal UserID As String) As String
        Dim i As Integer
        Dim DirTempDetailList As DirTemplateDetailEntityList
        Dim FolderAdmin As Admin.FolderAdmin
        Dim CasewareFolderList As String = String.Empty
        Try
            FolderAdmin = New Admin.FolderAdmin()
            DirTempDetailList = FolderAdmin.GetDirectoryTemplateDetail(DirTempCode, UserID)
            For i = 0 To DirTempDetailList.Count - 1
                If DirTempDetailList(i).IsCaseware = True Then
                    CasewareFolderList = CasewareFolderList + DirTempDetailList(i).DirectoryName + "*"
                End If
            Next

            ' Drops the trailing '*' that the loop adds after every name, so 'Tax*Letters*'
            ' becomes 'Tax*Letters'. The check keeps Substring from being called on an empty
            ' string, where length minus one would be negative.
            If Not CasewareFolderList Is Nothing AndAlso Not CasewareFolderList = "" Then
                CasewareFolderList = CasewareFolderList.Substring(0, CasewareFolderList.Length - 1)
            End If

            Return CasewareFolderList
        Catch objEx As DocumentException
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("Get Extended Folder failed.", err)
        Finally
            DMSLog = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates the client through the other Add. When a group GUID is given, it then adds the new
    ''' client to that group by updating the group with one member row in the Insert state. A
    ''' failure in the group update reaches the catch below, which votes to abort.
    ''' </summary>
    Public Sub Add(ByVal clientData As ClientEntity, ByVal clientDocumentData As ClientDocumentEntity, ByVal clientGroupData As ClientGroupEntity, ByVal caseWare As Boolean, ByVal userID As String)
        Dim strClientGuid As String
        Try
            Dim ClientGroup As New ClientGroup
            Dim NewGroupData As ClientGroupEntity
            Dim ClientGroupMember As New ClientGroupMemberEntity
            NewGroupData = New ClientGroupEntity
            Dim ClientGroupMemberList As New ClientGroupMemberList

            ' Only the group's GUID and name are copied into the entity sent to
            ' ClientGroup.Update, along with the member list built below.
            NewGroupData.ClientGroupGUID = clientGroupData.ClientGroupGUID
            NewGroupData.Name = clientGroupData.Name

            ' The returned string is used as the member's ClientGUID.
            strClientGuid = Add(clientData, clientDocumentData, userID, caseWare)

            ' And does not short-circuit, so both sides are evaluated. The string comparison
            ' accepts Nothing, and a Nothing GUID equals '' in Visual Basic, so a missing or empty
            ' GUID skips the group step without error.
            If Not clientGroupData.ClientGroupGUID Is Nothing And Not clientGroupData.ClientGroupGUID = "" Then
                ClientGroupMember.ClientGUID = strClientGuid
                ClientGroupMember.ClientGroupGUID = clientGroupData.ClientGroupGUID
                ClientGroupMember.RowState = RowState.Insert
                ClientGroupMemberList.Add(ClientGroupMember)
                NewGroupData.GroupMemberList = ClientGroupMemberList
                ClientGroup.Update(NewGroupData, userID)
            End If
            ContextUtil.SetComplete()
        Catch objEx As DocumentException
            ' An exception from the inner Add has already been logged there, so it is logged a
            ' second time here. An ApplicationException from it is wrapped again under the same
            ' message.
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("Client creation failed.", err)
        End Try
    End Sub

    ''' <summary>
    ''' Updates a client after the same tax client ID checks that Add makes, without Add's
    ''' required-field, character and email checks or its default tax ID choice. When the client's
    ''' ID or name changed and an unmanaged path is set, the folder named after the old name and ID
    ''' is renamed to the new path.
    ''' </summary>
    Public Sub Update(ByVal ClientData As ClientEntity, ByVal ClientDocumentData As ClientDocumentEntity, ByVal UserID As String)
        Dim MELRILIXClientID As String
        Dim i As Integer
        Dim Count As Integer
        Dim MELRILIXClientIDList As MELRILIXClientIDEntityList
        Dim countTemp As Integer
        Dim BothClientId As Boolean
        Dim PfxClientId As Boolean
        Dim GfxClientId As Boolean
        Dim taxtype As String
        Try
            ' There is no Nothing check first, so a Nothing ID or name makes Trim throw. The
            ' caller then gets 'Client update failed.' wrapping that exception.
            If ClientData.commonInfo.id.NewId.Trim.EndsWith(".") Then
                ClientData.commonInfo.id.NewId = ClientData.commonInfo.id.NewId.Trim().Trim("."c)
            End If
            If ClientData.commonInfo.Name1.Trim.EndsWith(".") Then
                ClientData.commonInfo.Name1 = ClientData.commonInfo.Name1.Trim.Trim("."c)
            End If
            ' The client's own GUID is passed here, where Add passes Nothing.
            If ClientIDExists(ClientData.commonInfo.id.NewId, ClientData.commonInfo.ClientGUID, ClientData.AccountID, UserID) Then
                Throw New DocumentException("Client ID Already Exists.")
            End If
            ' Same in-list duplicate and 'B' conflict check as in Add. Only rows in the Insert
            ' state are compared, and the counters reset for each outer entry.
            If Not ClientDocumentData.MELRILIXClientIDList Is Nothing _
                AndAlso ClientDocumentData.MELRILIXClientIDList.Count > 0 Then
                For i = 0 To ClientDocumentData.MELRILIXClientIDList.Count - 1
                    MELRILIXClientID = ClientDocumentData.MELRILIXClientIDList(i).MELRILIXClientID
                    taxtype = ClientDocumentData.MELRILIXClientIDList(i).TaxType
                    For Count = 0 To ClientDocumentData.MELRILIXClientIDList.Count - 1
                        If ClientDocumentData.MELRILIXClientIDList(Count).RowState = RowState.Insert Then
                            If Trim(ClientDocumentData.MELRILIXClientIDList(Count).MELRILIXClientID) = MELRILIXClientID And Trim(ClientDocumentData.MELRILIXClientIDList(Count).TaxType) = taxtype Then
                                countTemp = countTemp + 1
                                If countTemp >= 2 Then
                                    Throw New DocumentException("Tax Client ID Already Exists.")
                                End If
                            End If
                            If MELRILIXClientID IsNot Nothing Or MELRILIXClientID <> String.Empty Then
                                If Trim(ClientDocumentData.MELRILIXClientIDList(Count).MELRILIXClientID) = MELRILIXClientID And Trim(ClientDocumentData.MELRILIXClientIDList(Count).TaxType) = "P" Then
                                    PfxClientId = True
                                End If
                                If Trim(ClientDocumentData.MELRILIXClientIDList(Count).MELRILIXClientID) = MELRILIXClientID And Trim(ClientDocumentData.MELRILIXClientIDList(Count).TaxType) = "B" Then
                                    BothClientId = True
                                End If
                                If Trim(ClientDocumentData.MELRILIXClientIDList(Count).MELRILIXClientID) = MELRILIXClientID And Trim(ClientDocumentData.MELRILIXClientIDList(Count).TaxType) = "G" Then
                                    GfxClientId = True
                                End If
                                If PfxClientId And BothClientId Or GfxClientId And BothClientId Then
                                    Throw New DocumentException("Tax Client ID Already Exists.")
                                End If
                            End If
                        End If
                    Next Count
                    countTemp = 0
                    PfxClientId = False
                    BothClientId = False
                    GfxClientId = False
                Next i
            End If

            ' Any entries returned mean a conflicting tax client ID, and the update stops before
            ' any data is written.
            MELRILIXClientIDList = MELRILIXClientIDExists(ClientDocumentData.MELRILIXClientIDList, ClientData.AccountID, UserID)
            If Not MELRILIXClientIDList Is Nothing AndAlso MELRILIXClientIDList.Count > 0 Then
                Throw New DocumentException("Tax Client ID Already Exists.")
            End If
            ' Created after MELRILIXClientIDExists, whose Finally block sets ClientDL to
            ' Nothing.
            ClientDL = New ClientDALC
            ' Data is written first, and the folder rename below runs after it. A failed rename
            ' votes to abort through the catch below.
            ClientDL.Update(ClientData, ClientDocumentData, UserID)
            'Client Level  and Extended Folder Path Update
            'Start :DMS-892
            If (ClientDocumentData.UnmanagedPath <> "") Then
                ' ExistingId and ExistingName are compared with the new values, and the rename
                ' runs only if either differs.
                If (ClientData.commonInfo.id.NewId <> ClientData.commonInfo.id.ExistingId) Or (ClientData.commonInfo.Name1 <> ClientData.commonInfo.ExistingName) Then
                    UpdateExtendedPath(ClientDocumentData.UnmanagedPath, ClientData.commonInfo.id.ExistingId, ClientData.commonInfo.ExistingName)
                End If
            End If
            ContextUtil.SetComplete()
        Catch ObjEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(ObjEx.Message, ObjEx)
            Throw ObjEx
        Catch Err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(Err.Message, Err)
            Throw New ApplicationException("Client update failed.", Err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Renames the client's old folder to the new path. The old folder is looked for beside the new
    ''' one, under the name 'OldClientName - OldClientID'. Nothing happens when the old name or ID
    ''' is Nothing or empty.
    ''' </summary>
    Private Sub UpdateExtendedPath(ByVal Extendedpath As String, ByVal OldClientID As String, ByVal OldClientName As String)
        Try
            Dim lastSlashIndex As Integer
            Dim OldExtendedPath As String
            Dim ParentPath As String
            If Not (OldClientName Is Nothing) Then
                If Not (OldClientName = "") Then
                    If Not OldClientID Is Nothing _
                        AndAlso Not OldClientID = "" Then

                        'Start is Modified For DMS-892

                        lastSlashIndex = Extendedpath.LastIndexOf("\")
                        ' Example: Extendedpath 'D:\Docs\Beta - 200', old name 'Alpha' and old ID
                        ' '100' give parent 'D:\Docs' and old path 'D:\Docs\Alpha - 100'. A path
                        ' without a backslash makes LastIndexOf return -1 and Substring throw,
                        ' which surfaces as 'Update Extended Folder Failed.'.
                        ParentPath = Extendedpath.Substring(0, lastSlashIndex)
                        OldExtendedPath = ParentPath + "\" + (OldClientName + " - " + OldClientID)
                        ' The move happens only when the old folder exists and the new one does
                        ' not. A repeated call, or a folder already renamed, is left as it is
                        ' instead of failing on an existing target.
                        If System.IO.Directory.Exists(OldExtendedPath) And Not System.IO.Directory.Exists(Extendedpath) Then
                            System.IO.Directory.Move(OldExtendedPath, Extendedpath)
                        End If
                        'End  is Modified For DMS-892

                    End If
                End If
            End If
        Catch objEx As DocumentException
            ' This private helper casts its own abort vote, unlike the folder-creation helpers.
            ' Update's catch votes again on the rethrown exception.
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("Update Extended Folder Failed.", err)
        Finally
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the database row first and the client's folders after it, so a delete the database
    ''' refuses leaves the folders as they were. If a later step throws, the folders already
    ''' deleted are created again before the error is rethrown. Only the folder path is recreated,
    ''' not anything deleted with it.
    ''' </summary>
    Public Function Delete(ByVal ClientGUID As String, ByVal DeleteClientPortal As Boolean, ByVal UserID As String) As Boolean
        Dim Deleted As Boolean
        Dim DeleteUnmanaged As Boolean
        Dim ExtendedPath As String = String.Empty
        Dim ClientFolderPath As String = String.Empty

        Dim oDocumentEntity As MELRILIX.Document.Entity.Client.ClientDocumentEntity
        'Get the paths before they are deleted so the folders can be recreated if the delete fails
        Try
            ClientDL = New ClientDALC
            oDocumentEntity = ClientDL.GetDocumentClient(ClientGUID, UserID)

            ' When GetDocumentClient returns Nothing, both paths stay empty and no folder is
            ' touched after the delete.
            If Not oDocumentEntity Is Nothing Then
                ExtendedPath = oDocumentEntity.DocumentPath.ToString()
                ClientFolderPath = oDocumentEntity.UnmanagedPath.ToString()
            End If
            'Changed For DMS-892
            Delete = ClientDL.Delete(ClientGUID, UserID)

            ' Each folder delete runs only for a non-blank path. DeleteClientLevelFolder returns
            ' True or throws, so Deleted and DeleteUnmanaged are True only for deletes that
            ' finished, and the catch blocks recreate exactly those. Folders are deleted whatever
            ' Boolean the data layer's Delete returned; only an exception stops them.
            If ExtendedPath IsNot Nothing AndAlso ExtendedPath.Trim <> String.Empty Then
                Deleted = DeleteClientLevelFolder(ExtendedPath)
            End If

            If ClientFolderPath IsNot Nothing AndAlso ClientFolderPath.Trim <> String.Empty Then
                DeleteUnmanaged = DeleteClientLevelFolder(ClientFolderPath)
            End If

            'Changed For DMS-892
            ContextUtil.SetComplete()
        Catch objEx As SqlClient.SqlException
            ContextUtil.SetAbort()
            ' If the data delete threw, both flags are still False and no folder is recreated. If
            ' the unmanaged folder delete threw, only the document folder is put back.
            If Deleted = True Then
                'Changed For DMS-892
                CreateClientLevelFolder(ExtendedPath)
            End If
            If DeleteUnmanaged = True Then
                'Changed For DMS-892
                CreateClientLevelFolder(ClientFolderPath)
            End If
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            ' A SqlException with Number 99999 passes its own message to the caller. Any other SQL
            ' error gets the generic 'Client Delete Failed.'.
            If objEx.Number = 99999 Then
                Throw New ApplicationException(objEx.Message, objEx)
            Else
                Throw New ApplicationException("Client Delete Failed.", objEx)
            End If

        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            If Deleted = True Then
                'Changed For DMS-892
                CreateClientLevelFolder(ExtendedPath)
            End If
            If DeleteUnmanaged = True Then
                'Changed For DMS-892
                CreateClientLevelFolder(ClientFolderPath)
            End If
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            If Deleted = True Then
                'Changed For DMS-892
                CreateClientLevelFolder(ExtendedPath)
            End If
            If DeleteUnmanaged = True Then
                'Changed For DMS-892
                CreateClientLevelFolder(ClientFolderPath)
            End If
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("Client Delete Failed.", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    'Changed For DMS-892
    Private Function DeleteClientLevelFolder(ByVal FolderPath As String) As Boolean
        ' Deletes a folder if it exists and reports True, and a missing folder also counts as
        ' success. It never returns False, because a failure throws instead. That is what lets
        ' Delete treat True as meaning the folder was removed or was absent.
        Dim winfolder As FileIO.WinFolder = Nothing
        Dim success As Boolean
        Try
            success = False
            winfolder = New FileIO.WinFolder
            If winfolder.Exists(FolderPath) Then
                winfolder.Delete(FolderPath)
            End If
            success = True
        Catch objEx As DocumentException
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch ex As Exception
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(ex.Message, ex)
            Throw New System.ApplicationException("Client Level Folder Delete Failed.", ex)
        Finally
            If Not IsNothing(winfolder) Then
                winfolder = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Asks the data layer whether ClientID is taken within accountID, passing ClientGUIDString
    ''' through as given. Like the other public calls, it clears ClientDL on the way out.
    ''' </summary>
    Public Function ClientIDExists(ByVal ClientID As String, ByVal ClientGUIDString As String, ByVal accountID As Int32, ByVal UserID As String) As Boolean
        Try
            ClientIDExists = True
            ClientDL = New ClientDALC
            ClientIDExists = ClientDL.ClientIDExists(ClientID, ClientGUIDString, accountID)
            ContextUtil.SetComplete()
        Catch ObjEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(ObjEx.Message, ObjEx)
            Throw ObjEx
        Catch Err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(Err.Message, Err)
            Throw New ApplicationException("ClientID Check Failed.", Err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Searches by client name and search type. The GetClientList overloads differ only in which
    ''' filter arguments they forward to the matching ClientDALC.GetClientList.
    ''' </summary>
    Public Function GetClientList(ByVal OrganizationCode As String, ByVal OfficeId As Integer, ByVal ClientName As String, ByVal Searchtype As SearchTypes, ByVal UserId As String) As ClientDocumentEntityList
        Try
            GetClientList = Nothing
            ClientDL = New ClientDALC
            GetClientList = ClientDL.GetClientList(OrganizationCode, OfficeId, ClientName, Searchtype, UserId)
            ContextUtil.SetComplete()
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("Document Client Retrieve Failed", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Searches by the fields of a ClientDocumentEntity. ExcludeClients is forwarded unchanged and
    ''' is Nothing when omitted.
    ''' </summary>
    Public Function GetClientList(ByVal OrganizationCode As String, ByVal OfficeId As Integer, ByVal ClientData As ClientDocumentEntity, ByVal Searchtype As SearchTypes, ByVal UserId As String, Optional ByVal ExcludeClients As String = Nothing) As ClientDocumentEntityList
        Try
            GetClientList = Nothing
            ClientDL = New ClientDALC
            GetClientList = ClientDL.GetClientList(OrganizationCode, OfficeId, ClientData, Searchtype, UserId, ExcludeClients)
            ContextUtil.SetComplete()
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("Document Client Retrieve Failed.", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists clients by the client group GUID string, forwarded as given.
    ''' </summary>
    Public Function GetClientList(ByVal OrganizationCode As String, ByVal OfficeId As Integer, ByVal ClientGroupGuidString As String, ByVal UserId As String) As ClientDocumentEntityList
        Try
            GetClientList = Nothing
            ClientDL = New ClientDALC
            GetClientList = ClientDL.GetClientList(OrganizationCode, OfficeId, ClientGroupGuidString, UserId)
            ContextUtil.SetComplete()
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("Document Client Retrieve Failed.", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the client's general entity. GetClientDocumentInfo below returns the document-side
    ''' entity for the same GUID, the one Delete reads its folder paths from.
    ''' </summary>
    Public Function GetClientInfo(ByVal ClientGUID As String, ByVal UserID As String) As ClientEntity
        Try
            GetClientInfo = Nothing
            ClientDL = New ClientDALC
            GetClientInfo = ClientDL.GetClientInfo(ClientGUID, UserID)
            ContextUtil.SetComplete()
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("Client Retrieve Failed.", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    Public Function GetClientDocumentInfo(ByVal ClientGUID As String, ByVal UserID As String) As ClientDocumentEntity
        Try
            GetClientDocumentInfo = Nothing
            ClientDL = New ClientDALC
            GetClientDocumentInfo = ClientDL.GetDocumentClient(ClientGUID, UserID)
            ContextUtil.SetComplete()
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("Document Client Retrieve Failed.", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the data layer's client list for an office as one string, with ProjectFilter
    ''' forwarded unchanged.
    ''' </summary>
    Public Function GetClientList(ByVal OfficeID As Integer, ByVal ProjectFilter As Boolean) As String
        Try
            Dim strClient As String = Nothing
            ClientDL = New ClientDALC
            strClient = ClientDL.GetClientList(OfficeID, ProjectFilter)
            ContextUtil.SetComplete()
            Return strClient
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("Document Client Retrieve Failed.", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the client type list through a fresh ClientDALC. The vote, log and wrap steps match
    ''' the other read methods.
    ''' </summary>
    Public Function GetClientTypeEntity() As ClientTypeEntityList
        Dim ClientTypeList As ClientTypeEntityList
        Try
            ClientDL = New ClientDALC
            ClientTypeList = ClientDL.GetClientTypeEntity()
            ContextUtil.SetComplete()
            Return ClientTypeList
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("zClientEntity Retrieve Failed.", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the country list from the data layer.
    ''' </summary>
    Public Function GetCountryList() As CountryList
        Dim countrylist As CountryList
        Try
            ClientDL = New ClientDALC
            countrylist = ClientDL.GetCountryList()
            ContextUtil.SetComplete()
            Return countrylist
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("zClientEntity Retrieve Failed.", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the state or province list for the given CountryKey.
    ''' </summary>
    Public Function GetStateProvinceList(ByVal CountryKey As String) As StateList
        Dim StateList As StateList
        Try
            ClientDL = New ClientDALC
            StateList = ClientDL.GetStateProvinceList(CountryKey)
            ContextUtil.SetComplete()
            Return StateList
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("zClientEntity Retrieve Failed.", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses a local ClientDALC instead of the ClientDL field, so it does not clear a data object
    ''' another call set up. CaseWare is an Integer here and is forwarded unchanged.
    ''' </summary>
    Public Function GetClientDirectoryTemplate(ByVal ClientGUID As String, ByVal CaseWare As Integer) As DirTemplateDetailEntityList
        Dim ClientDAC As ClientDALC = Nothing
        Try
            GetClientDirectoryTemplate = Nothing
            ClientDAC = New ClientDALC()
            GetClientDirectoryTemplate = ClientDAC.GetClientDirectoryTemplate(ClientGUID, CaseWare)
            ContextUtil.SetComplete()
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("Get Client Directory Template Failed.", err)
        Finally
            If Not IsNothing(ClientDAC) Then
                ClientDAC = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    Private Sub checkSpecialCharacter(ByVal value As String, ByVal msg As String)
        ' Refuses nine characters, the ones Windows does not allow in file or folder names. The
        ' client ID and name become part of folder names, as the 'Name - ID' pattern in
        ' UpdateExtendedPath shows.
        Dim invalidChar() As Char = {"\"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c, "/"c}
        ' A Nothing value would throw here, and Add calls this only after its Nothing checks.
        If value.IndexOfAny(invalidChar) <> -1 Then
            Throw New DocumentException("Invalid " + msg + " / \: * ? < > | ")
        End If
    End Sub

    ''' <summary>
    ''' Returns the tax client IDs stored for a client, with taxType and userID forwarded to the
    ''' data layer unchanged.
    ''' </summary>
    Public Function GetMELRILIXClientIDList(ByVal clientGUID As String, ByVal taxType As String, ByVal userID As String) As MELRILIXClientIDEntityList
        Try
            GetMELRILIXClientIDList = Nothing
            ClientDL = New ClientDALC
            GetMELRILIXClientIDList = ClientDL.GetMELRILIXClientIDList(clientGUID, taxType, userID)
            ContextUtil.SetComplete()
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("MELRILIXClientID List Retrieve Failed.", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' The parameter variable is reused to hold the data layer's result. Add and Update treat a
    ''' non-empty result as a conflict, and a Nothing or empty result as none.
    ''' </summary>
    Public Function MELRILIXClientIDExists(ByVal MELRILIXClientIDList As MELRILIXClientIDEntityList, _
        ByVal accountID As Int32, ByVal userID As String) As MELRILIXClientIDEntityList
        Try
            ClientDL = New ClientDALC
            MELRILIXClientIDList = ClientDL.MELRILIXClientIDExists(MELRILIXClientIDList, accountID, userID)
            ContextUtil.SetComplete()
            Return MELRILIXClientIDList
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            Throw objEx
        Catch err As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(err.Message, err)
            Throw New ApplicationException("MELRILIXClientID List Retrieve Failed.", err)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Catches every exception, DocumentException included, and wraps it. Log entries are written
    ''' under the ClientGroup type rather than Clients. The result is returned after the Try, so on
    ''' success the Finally block runs first and clears the fields.
    ''' </summary>
    Public Function GetClientGroupList(ByVal accountID As Int32, ByVal organizationCode As String, _
        ByVal officeID As Int32, ByVal clientNameSearch As String, _
        ByVal searchtype As String, ByVal userID As String) As ClientDocumentEntityList
        Try
            ClientDL = New ClientDALC
            GetClientGroupList = ClientDL.GetClientGroupList(accountID, organizationCode, officeID, clientNameSearch, searchtype)
            ContextUtil.SetComplete()
        Catch objEx As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(objEx.Message, objEx)
            Throw New ApplicationException("Get Client Group List Failed.", objEx)
        Finally
            If Not IsNothing(ClientDL) Then
                ClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
        Return GetClientGroupList
    End Function

    Public Function IsValidEmail(ByVal email As String) As Boolean

        Dim iAsc As Integer
        Dim i As Integer
        Dim bvalid As Boolean
        Dim sChar As String
        Dim sName() As String
        Dim Name As String

        Try
            bvalid = True
            sName = Split(email, "@")

            ' check if exactly 2 elements
            'if not return false
            If UBound(sName) <> 1 Then
                bvalid = False
                Return bvalid
            End If

            ' for each element within the email... 
            For Each Name In sName
                ' ...check if length = 0... 
                ' if length = 0 then return false 
                'eg. "@" or "abc@" will be false 
                If Len(Name) <= 0 Then
                    bvalid = False
                    Return bvalid
                End If

                ' ...check for invalid characters 
                ' if characters are found, return false 
                'eg. "abc'def@" or "#$abc@def" will be false 
                For i = 1 To Len(Name)
                    sChar = LCase(Mid(Name, i, 1))
                    ' InStr is 1-based and returns 0 when the character is not in the allowed
                    ' list. Digits are accepted through IsNumeric instead. Each character is
                    ' tested on its own, so '+' or a space fails.
                    iAsc = InStr("abcdefghijklmnopqrstuvwxyz_-.", sChar)

                    'invalid character if ascii value is 0 
                    ' or if not numeric and iasc = 0, return false 
                    If iAsc <= 0 And Not IsNumeric(sChar) Then
                        bvalid = False
                        Return bvalid
                    End If
                Next i

                ' ...check for periods at start or end of each element 
                ' if found, return false 
                If Left(Name, 1) = "." Or Right(Name, 1) = "." Then
                    bvalid = False
                    Return bvalid
                End If
            Next

            ' ...check the extension on the domain in 
            ' the email parameter 
            ' ensure that the lenght of the substring after the 
            ' last "." is 2 or 3 
            ' eg. @abc.de is ok, @abc.def is ok, '@abc.defg will be false 
            'or if there is no "." after the @ symbol, return false 
            If InStr(sName(1), ".") <= 0 Then
                bvalid = False
                Return bvalid
            End If

            ' Length of the part after the last period: for 'mail.com', 8 minus position 5 gives
            ' 3, which passes; for 'mail.info', 9 minus 5 gives 4, which fails.
            i = Len(sName(1)) - InStrRev(sName(1), ".")
            If i <> 2 And i <> 3 Then
                bvalid = False
                Return bvalid
            End If

            ' ...check for double periods ".." 
            'if found, return false 
            'eg. "abc..def@hjk" will be false 
            If InStr(email, "..") > 0 Then
                ' The whole address is searched, so '..' in either part fails here even after the
                ' earlier checks have passed.
                bvalid = False
            End If

            Return bvalid

        Catch ex As Exception
            ' Any unexpected error becomes an ApplicationException without the original as inner
            ' exception.
            Throw New ApplicationException("Email Validation Check Filed.")
        End Try

    End Function

    ''' <summary>
    ''' Returns the data layer's StringBuilder for the given office and last-updated time. It works
    ''' through a local ClientDALC rather than the shared field.
    ''' </summary>
    Public Function GetClientListByLastUpdatedDate(ByVal officeId As Integer, _
                   ByVal lastUpdatedDateTime As DateTime) As StringBuilder
        Dim objClientDalc As ClientDALC = Nothing
        Dim clientList As StringBuilder

        Try
            objClientDalc = New ClientDALC
            clientList = objClientDalc.GetClientListByLastUpdatedDate(officeId, lastUpdatedDateTime)
            ContextUtil.SetComplete()
            Return clientList
        Catch objEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(objEx.Message, objEx)
            ' A bare Throw rethrows the DocumentException with its original stack trace kept.
            Throw
        Catch ex As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Document Client Retrieve Failed", ex)
        Finally
            If objClientDalc IsNot Nothing Then
                objClientDalc = Nothing
            End If

            If DMSLog IsNot Nothing Then
                DMSLog = Nothing
            End If
        End Try
    End Function

End Class
