' Creates, updates, reads and deletes client portals as a COM+ serviced component, so every public
' method votes commit or abort through ContextUtil. Add drives the longest path: it checks
' licensed disk space, saves the portal rows, reads back the portal code and stamps it on every
' configuration, search, security and administrator record, then sends a notification and builds a
' search catalog. Folder work runs through CreateDirectory and DeletePhysicalFolder, and each
' catch block undoes it, because a transaction abort cannot restore the file system. The
' PublishClientDL field is rebuilt per call.
Imports System.EnterpriseServices
Imports System.IO
Imports MELRILIX.Document.DAL.ClientDAL
Imports MELRILIX.Document.Logging
Imports MELRILIX.Document.Entity.Client
Imports MELRILIX.ClientPortal.Entity.Admin
Imports MELRILIX.ClientPortal.Entity.UserSecurity
Imports MELRILIX.Document.Entity.Document
Imports MELRILIX.Document.Business.Organization
Imports MELRILIX.Document.Entity.EmailNotification
Imports MELRILIX.Document.Business.EmailNotification

''' <summary>
''' Required means each call joins the caller's COM+ transaction or starts one, at ReadCommitted
''' isolation. The votes cast with ContextUtil.SetComplete and SetAbort decide whether that
''' transaction commits.
''' </summary>
<Transaction(TransactionOption.Required, Isolation:=TransactionIsolationLevel.ReadCommitted), _
Serializable()> _
Public Class PublishClient
    Inherits ServicedComponent

    ''' <summary>
    ''' Assigned at the start of Add, Update, GetPublishClient, GetUserList, DocumentExists and
    ''' DeleteClientPortal. None of the private helpers read or assign it.
    ''' </summary>
    Private PublishClientDL As PublishClientDALC
    ''' <summary>
    ''' Stays Nothing until a catch block needs to log. It is then built with the type to log under,
    ''' and most methods clear it in Finally.
    ''' </summary>
    Private DMSLog As DMSLogger


    ''' <summary>
    ''' Order matters: the portal code exists only after AddPublishClient and GetPublishClient run,
    ''' and every later record is keyed by it. ClientCreateData is ByRef because on success its
    ''' OrganizationCode is overwritten with a catalog status message. UserData returns to the
    ''' caller with the generated administrator credentials.
    ''' </summary>
    Public Sub Add(ByVal officeID As Integer, ByVal PublishClientDataList As PublishClientList, ByVal ClientCompanyData As PublishCompanyCreateEntity, ByRef ClientCreateData As PublishClientCreateEntity, ByVal fileAppsEntLst As FileAppsEntityList, ByVal SystemConfigDataList As SystemConfigEntityList, ByVal searchConfigData As CP_SearchConfigEntity, ByVal searchConfigData1 As CP_SearchConfigEntity, ByVal quickSearchData As CP_QuickSearchEntity, ByVal UserData As UserEntity, ByVal emailID As String, ByVal companyName As String, ByVal UserId As String)

        Dim accountID As Integer
        Dim DirectorySpace As Double = 0
        Dim DirectoryCreated As Boolean = False
        Dim DirectoryPath As String = String.Empty
        Dim i As Integer
        Dim DocMetaAdmin As MELRILIX.ClientPortal.Business.Admin.DocMetadataAdmin
        Dim SetupAdm As MELRILIX.ClientPortal.Business.Admin.SetupAdmin
        Dim PortOrgCode As Integer

        Dim clientGUID As String = String.Empty
        Dim clientID As String = String.Empty
        Dim clientName As String = String.Empty

        Dim OrganizationCode As String = String.Empty

        Dim CPSearchConfig As MELRILIX.ClientPortal.Business.Admin.CP_SearchConfiguration
        Dim CPsecurity As MELRILIX.ClientPortal.Business.UserSecurity.SecurityGroup
        Dim j As Integer

        Dim gpsecurity As MELRILIX.ClientPortal.Business.UserSecurity.SecurityGroup
        Dim UserDetails As MELRILIX.ClientPortal.Business.UserSecurity.User

        Dim AccessGroupListData As AccessGroupList

        Dim GroupListData As MELRILIX.ClientPortal.Entity.UserSecurity.UserGroupList
        Dim GroupData As MELRILIX.ClientPortal.Entity.UserSecurity.UserGroupEntity

        Dim IndexCatalogCreation As Boolean


        Dim SmartTags As Dictionary(Of String, String)
        Dim docVersionInfo As MELRILIX.Document.Business.Configuration.VersionInfo

        Try
            PublishClientDL = New PublishClientDALC()
            DocMetaAdmin = New MELRILIX.ClientPortal.Business.Admin.DocMetadataAdmin()
            SetupAdm = New MELRILIX.ClientPortal.Business.Admin.SetupAdmin()
            CPSearchConfig = New MELRILIX.ClientPortal.Business.Admin.CP_SearchConfiguration()
            CPsecurity = New MELRILIX.ClientPortal.Business.UserSecurity.SecurityGroup()
            UserDetails = New MELRILIX.ClientPortal.Business.UserSecurity.User()
            gpsecurity = New MELRILIX.ClientPortal.Business.UserSecurity.SecurityGroup()
            GroupListData = New MELRILIX.ClientPortal.Entity.UserSecurity.UserGroupList()
            docVersionInfo = New MELRILIX.Document.Business.Configuration.VersionInfo


            ' The account comes from the first file application entry. An empty or missing list
            ' leaves accountID at 0, and that 0 then flows into the disk check, the email and the
            ' catalog name.
            If Not fileAppsEntLst Is Nothing AndAlso fileAppsEntLst.Count > 0 Then
                accountID = fileAppsEntLst.Item(0).AccountID
            End If

            If Not PublishClientDataList Is Nothing AndAlso PublishClientDataList.Count > 0 Then
                clientGUID = PublishClientDataList.Item(0).ClientGUID
                clientID = PublishClientDataList.Item(0).ClientID
                clientName = PublishClientDataList.Item(0).ClientName
                OrganizationCode = PublishClientDataList.Item(0).OrganizationCode
            End If

            'Adding this Code to get the document version
            If docVersionInfo.GetDocumentVersion() = "ASP" Then
                ' Runs only when the configured document version is "ASP". Example: a DiskCost of
                ' 600 against 500 allotted throws "…Licensed disk space - 500.00 MB.". The "#.00"
                ' format prints 0.5 as ".50".
                DirectorySpace = GetAllotedDiskSpace(accountID, UserId)
                If PublishClientDataList.Item(0).DiskCost > DirectorySpace Then

                    Throw New ApplicationException("Disk space should be less than Licensed disk space - " & Format(DirectorySpace, "#.00") & " MB.")

                End If
            End If
            ' The list is inserted, then re-read by clientGUID. The portal code used from here on
            ' comes from the stored row, not from the input list.
            PublishClientDL.AddPublishClient(PublishClientDataList, UserId)
            PublishClientDataList = PublishClientDL.GetPublishClient(clientGUID, UserId)

            ' If the re-read finds nothing, PortOrgCode stays 0 and every record below is stamped
            ' "0".
            If Not PublishClientDataList Is Nothing AndAlso PublishClientDataList.Count > 0 Then
                PortOrgCode = PublishClientDataList(0).PublishCode
            End If


            ' The company and client creation rows carry the portal code, not the OrganizationCode
            ' taken from the input list.
            ClientCompanyData.OrganizationCode = CStr(PortOrgCode)
            PublishClientDL.AddPublishCompanyCreation(ClientCompanyData, UserId)


            ClientCreateData.OrganizationCode = CStr(PortOrgCode)
            PublishClientDL.AddPublishClientCreation(ClientCreateData, UserId)


            ' DirectoryPath is kept in a local so the catch blocks can still remove the folder.
            DirectoryPath = ClientCreateData.DirectoryPath

            ' The folder is made only for portals with a client area. The flag tells the catch
            ' blocks to remove it, since a rollback cannot undo a folder, and so is set only when
            ' the folder was missing. And, not AndAlso: the Compress folder is still made.
            If PublishClientDataList.Item(0).ClientArea Then
                DirectoryCreated = Not Directory.Exists(DirectoryPath) And CreateDirectory(DirectoryPath)
            End If

            ' Every file application entry is re-keyed to the new portal before the list is saved.
            If Not fileAppsEntLst Is Nothing AndAlso fileAppsEntLst.Count > 0 Then
                For i = 0 To fileAppsEntLst.Count - 1
                    fileAppsEntLst.Item(i).OrganizationCode = CStr(PortOrgCode)
                Next
            End If
            DocMetaAdmin.AddFileAppsList(fileAppsEntLst, UserId)

            ' The same re-keying is done for the system configuration entries.
            If Not SystemConfigDataList Is Nothing AndAlso SystemConfigDataList.Count > 0 Then
                For i = 0 To SystemConfigDataList.Count - 1
                    SystemConfigDataList.Item(i).OrganizationCode = CStr(PortOrgCode)
                Next
            End If

            SetupAdm.AddSystemConfigList(SystemConfigDataList, UserId)

            ' Two search configurations are added, and the quick search is updated rather than
            ' added. A Nothing entity here raises NullReferenceException, which the general catch
            ' turns into an abort.
            searchConfigData.OrganizationCode = CStr(PortOrgCode)
            CPSearchConfig.AddSearchConfig(searchConfigData, UserId)

            searchConfigData1.OrganizationCode = CStr(PortOrgCode)
            CPSearchConfig.AddSearchConfig(searchConfigData1, UserId)

            quickSearchData.OrganizationCode = CStr(PortOrgCode)
            CPSearchConfig.UpdateQuickSearch(quickSearchData, UserId)

            ' Must run before GetSecurityGroup below. That read depends on these default groups,
            ' and an empty result throws "No data found".
            CPsecurity.AddDefaultSecurityGroup(CStr(PortOrgCode), UserId)

            ''Adding User Administrator
            UserData.FirstName = "admin" & CStr(PortOrgCode)
            ' The administrator's user ID is derived from the portal code; code 42 gives
            ' "admin42". Its password is random, and the caller reads it from UserData.
            UserData.UserID = "admin" & CStr(PortOrgCode)
            ' Declaring passwordBytes(8) gives 9 bytes, since VB array bounds are inclusive. Nine
            ' bytes encode to exactly 12 Base64 characters with no padding.
            Dim passwordBytes(8) As Byte
            System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(passwordBytes)
            UserData.Password = Convert.ToBase64String(passwordBytes)
            UserData.DocUserData.DefaultOrganization = CStr(PortOrgCode)

            AccessGroupListData = gpsecurity.GetSecurityGroup(CStr(PortOrgCode), UserId)
            If AccessGroupListData.Count <= 0 Then
                Throw New ApplicationException("No data found")
            End If
            ' Each security group of the new portal becomes a membership row for the
            ' administrator, marked RowState.Add so AddUser inserts it.
            For j = 0 To AccessGroupListData.Count - 1

                GroupData = New MELRILIX.ClientPortal.Entity.UserSecurity.UserGroupEntity

                GroupData.AccountId = AccessGroupListData(j).AccountId

                GroupData.GroupCode = AccessGroupListData(j).GroupCode
                GroupData.OrganizationCode = AccessGroupListData(j).OrganizationCode


                GroupData.RowState = MELRILIX.ClientPortal.Entity.UserSecurity.RowState.Add
                GroupListData.Add(GroupData)

            Next
            UserData.UserGroupData = GroupListData
            ' The user is saved only after the group list is attached, so the administrator is
            ' created with its memberships in the same call.
            UserDetails.AddUser(UserData, UserId)


            ' Configure Email Notification

            Dim objEmailNotification As MELRILIX.Document.Business.EmailNotification.EmailConfigure = New MELRILIX.Document.Business.EmailNotification.EmailConfigure()
            ' The check and the mail use OrganizationCode from the input list. The new portal code
            ' goes only into the smart tags and the document argument.
            If (objEmailNotification.IsEmailConfigured(OrganizationCode, Entity.EmailNotification.EmailEventType.newClientCreation, UserId)) Then
                SmartTags = FillSmartTag(PortOrgCode, clientID, clientName, companyName)
                ' The smart tags give the message its portal ID, client ID, client name and
                ' company name. The mail is sent for a Folder document to PortalUser recipients.
                objEmailNotification.SendMail(accountID, officeID, OrganizationCode, UserId, SmartTags, Entity.EmailNotification.EmailEventType.newClientCreation, Entity.EmailNotification.PortalDocumentType.Folder, CStr(PortOrgCode), Entity.EmailNotification.EmailUserType.PortalUser, "")
            End If


            ' A catalog failure is swallowed so the portal itself still commits. The outcome is
            ' reported only through ClientCreateData.OrganizationCode below.
            Try
                'Creating Index Server Catalogue
                CreateIndexServerCatalogue(accountID, ClientCreateData.DirectoryPath)
                IndexCatalogCreation = True

            Catch ex As Exception
            End Try

            ' The commit vote comes before the status text is written, so the catalog result
            ' cannot affect the transaction.
            ContextUtil.SetComplete()

            ' The caller must read this field as a status message. After a successful Add it no
            ' longer holds the portal code set earlier.
            If (Not IndexCatalogCreation) Then
                ClientCreateData.OrganizationCode = "Catalog creation failed"
            Else
                ClientCreateData.OrganizationCode = "Catalog created"
            End If


        Catch docException As Logging.DocumentException
            ' Each catch votes abort, removes the folder only if this call made it, logs and
            ' rethrows. No error is wrapped.
            ContextUtil.SetAbort()

            If DirectoryCreated = True Then
                DeletePhysicalFolder(DirectoryPath)
            End If

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(docException.Message, docException)

            Throw docException
        Catch appException As ApplicationException
            ContextUtil.SetAbort()

            If DirectoryCreated = True Then
                DeletePhysicalFolder(DirectoryPath)
            End If

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(appException.Message, appException)

            Throw appException

        Catch ex As Exception
            ContextUtil.SetAbort()
            'Deleting Physical folder created
            If DirectoryCreated = True Then
                DeletePhysicalFolder(DirectoryPath)
            End If

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw ex
        Finally
            ' PublishClientDL is an instance field reused by every method, so each public method
            ' creates its own and clears it here.
            If Not IsNothing(PublishClientDL) Then
                PublishClientDL.Dispose()
                PublishClientDL = Nothing
            End If

            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If


        End Try
    End Sub

    ''' <summary>
    ''' Applies disk-space and client-area changes, then saves the list. Only the first entry is
    ''' used for the disk check and the folder decision.
    ''' </summary>
    Public Sub Update(ByVal PublishClientDataList As PublishClientList, ByVal AccountID As Integer, ByVal UserId As String)
        Dim DirectorySpace As Double
        Dim DirectoryCreated As Boolean = False
        Dim DirectoryPath As String = String.Empty

        Try
            PublishClientDL = New PublishClientDALC()


            Dim docVersionInfo As New MELRILIX.Document.Business.Configuration.VersionInfo

            ' The same licence check as in Add, but here it throws DocumentException. The first
            ' catch rethrows that unwrapped, so the caller sees this exact message.
            If docVersionInfo.GetDocumentVersion() = "ASP" Then
                DirectorySpace = GetAllotedDiskSpace(AccountID, UserId)
                If PublishClientDataList.Item(0).DiskCost > DirectorySpace Then

                    Throw New DocumentException("Disk space should be less than Licensed disk space - " & Format(DirectorySpace, "#.00") & " MB.")

                End If
            End If

            DirectoryPath = PublishClientDataList.Item(0).Clientareadir.ToString

            ' Turning the client area on creates the folder only when it is missing. Turning it
            ' off deletes an existing folder only when no documents remain. Any other combination
            ' leaves the file system alone.
            If PublishClientDataList.Item(0).ClientArea = True AndAlso Not Directory.Exists(DirectoryPath) Then

                DirectoryCreated = CreateDirectory(DirectoryPath)

            ElseIf PublishClientDataList.Item(0).ClientArea = False AndAlso Directory.Exists(DirectoryPath) Then
                Dim pGUID As String
                Dim pCode As Integer
                Dim docExists As Boolean

                pGUID = PublishClientDataList.Item(0).ClientGUID.ToString
                pCode = PublishClientDataList.Item(0).PublishCode

                ' pGUID must parse as a GUID. If it does not, the FormatException reaches the
                ' general catch and becomes "Client Portal Update Failed.".
                docExists = PublishClientDL.DocumentExists(New Guid(pGUID), pCode.ToString)

                If docExists = True Then

                    Throw New DocumentException("Delete client area documents before deleting the client area.")

                Else

                    ' DirectoryCreated stays False on this branch, so the catch blocks below do
                    ' nothing about this deletion.
                    DeletePhysicalFolder(DirectoryPath)

                End If

            End If

            ' The database update runs after the folder change, so a refused update can still
            ' abort after the folder was made or removed.
            PublishClientDL.UpdatePublishClient(PublishClientDataList, UserId)
            ContextUtil.SetComplete()

        Catch ex As Logging.DocumentException
            ContextUtil.SetAbort()

            If DirectoryCreated = True Then
                DeletePhysicalFolder(DirectoryPath)
            End If

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw ex
        Catch ex As Exception
            ContextUtil.SetAbort()

            If DirectoryCreated = True Then
                DeletePhysicalFolder(DirectoryPath)
            End If

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw New ApplicationException("Client Portal Update Failed.", ex)
        Finally
            If Not IsNothing(PublishClientDL) Then
                PublishClientDL.Dispose()
                PublishClientDL = Nothing
            End If

            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If


        End Try
    End Sub

    ''' <summary>
    ''' A read wrapped in the same vote, log and dispose pattern. DocumentException passes through
    ''' unchanged, and other errors are wrapped.
    ''' </summary>
    Public Function GetPublishClient(ByVal ClientGUID As String, ByVal UserId As String) As PublishClientList

        Try
            Dim PublishClientData As PublishClientList = Nothing
            PublishClientDL = New PublishClientDALC()

            PublishClientData = PublishClientDL.GetPublishClient(ClientGUID, UserId)

            ContextUtil.SetComplete()

            Return PublishClientData


        Catch docApplicationException As Logging.DocumentException
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(docApplicationException.Message, docApplicationException)

            Throw docApplicationException
        Catch ex As Exception

            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw New ApplicationException("Get PortalInfo Failed.", ex)
        Finally
            If Not IsNothing(PublishClientDL) Then
                PublishClientDL.Dispose()
                PublishClientDL = Nothing
            End If

            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If

        End Try
    End Function

    ''' <summary>
    ''' Creates the client folder and also a "Compress" folder beside it in the parent. For
    ''' "D:\Portals\C1" the second folder is "D:\Portals\Compress". A blank path returns False. It
    ''' returns True even when both folders already existed, so callers check first that the folder
    ''' is missing before they count it as made.
    ''' </summary>
    Private Function CreateDirectory(ByVal FolderPath As String) As Boolean
        ' A Nothing, empty or all-space path returns False before anything touches the file
        ' system.
        If FolderPath Is Nothing OrElse FolderPath.Trim() = String.Empty Then
            Return False

        End If
        Dim CompressPath As String
        Dim VirtualFolder As Business.FileIO.WinFolder = Nothing
        Dim lastPos As Integer = 0
        lastPos = FolderPath.LastIndexOf("\")

        CompressPath = FolderPath.Substring(0, lastPos)

        ' Each folder is checked before it is created, so calling this again for an existing
        ' portal adds nothing.
        Try

            VirtualFolder = New Business.FileIO.WinFolder()
            If Not VirtualFolder.Exists(FolderPath) Then
                VirtualFolder.Create(FolderPath)
            End If

            If Not VirtualFolder.Exists(CompressPath & "\Compress") Then

                VirtualFolder.Create(CompressPath & "\Compress")

            End If

            Return True

        Catch ex As Logging.DocumentException
            ' SetAbort here dooms the work of the public method that called this helper, because
            ' both run in the same context.
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw ex
        Catch ex As Exception
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw New ApplicationException("Physical Folder creation failed.", ex)
        Finally
            'clean up Objects
            If Not IsNothing(VirtualFolder) Then
                VirtualFolder = Nothing
            End If

            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns the users of one portal code as the data layer supplies them. Errors follow the same
    ''' pass-through or wrap rule as GetPublishClient.
    ''' </summary>
    Public Function GetUserList(ByVal PublishCode As Integer, ByVal UserId As String) As PublishUserEntityList


        Try
            Dim PublishUserList As PublishUserEntityList = Nothing
            PublishClientDL = New PublishClientDALC()
            PublishUserList = PublishClientDL.GetUserList(PublishCode, UserId)
            ContextUtil.SetComplete()

            Return PublishUserList
        Catch docApplicationException As Logging.DocumentException
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(docApplicationException.Message, docApplicationException)

            Throw docApplicationException
        Catch ex As Exception

            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw New ApplicationException("Get User List Failed.", ex)
        Finally
            If Not IsNothing(PublishClientDL) Then
                PublishClientDL.Dispose()
                PublishClientDL = Nothing
            End If

            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If

        End Try

    End Function


    ''' <summary>
    ''' Returns True whether or not the folder existed. In DeleteClientPortal a True result
    ''' therefore means "reached", not "removed".
    ''' </summary>
    Private Function DeletePhysicalFolder(ByVal FolderPath As String) As Boolean

        Dim VirtualFolder As Business.FileIO.WinFolder
        VirtualFolder = Nothing
        Try


            VirtualFolder = New Business.FileIO.WinFolder()
            ' Checking first means a folder already gone is not an error.
            If VirtualFolder.Exists(FolderPath) Then

                'Delete PhysicalFolder for Client
                VirtualFolder.Delete(FolderPath)
            End If
            Return True

        Catch ex As Logging.DocumentException
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw ex
        Catch ex As Exception
            ' On failure it votes abort and wraps the error. A failed delete therefore also undoes
            ' the database work of the calling method.
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw New ApplicationException("Physical Folder Delete Failed.", ex)
        Finally
            'clean up Objects
            If Not IsNothing(VirtualFolder) Then
                VirtualFolder = Nothing
            End If

            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If

        End Try

    End Function

    'Checks if the document associated with the client.
    Public Function DocumentExists(ByVal ClientGUID As Guid, ByVal OrgnizationCode As String) As Boolean
        Dim docExists As Boolean

        Try
            ' Starting at True means a failed lookup never yields a misleading False; the catch
            ' blocks rethrow instead.
            docExists = True
            PublishClientDL = New PublishClientDALC()
            docExists = PublishClientDL.DocumentExists(ClientGUID, OrgnizationCode)
            ContextUtil.SetComplete()
            Return docExists

        Catch docApplicationException As Logging.DocumentException
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(docApplicationException.Message, docApplicationException)

            Throw docApplicationException
        Catch ex As Exception
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw New ApplicationException("Document Exists Check Failed.", ex)
        Finally
            If Not IsNothing(PublishClientDL) Then
                PublishClientDL.Dispose()
                PublishClientDL = Nothing
            End If

            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try


    End Function

    ''' <summary>
    ''' The database rows are deleted before the folder, so a delete the database refuses leaves
    ''' the folder as it was. If anything later fails, the folder is recreated, but only as an
    ''' empty folder plus its Compress sibling; its former contents are not restored.
    ''' </summary>
    Public Sub DeleteClientPortal(ByVal ClientGUID As Guid, ByVal UserId As String)
        Dim PhysicalFolderDeleted As Boolean
        Dim psPath As String = String.Empty

        Try
            PublishClientDL = New PublishClientDALC

            'Getting Published Client Details
            Dim publishClientData As PublishClientList
            Dim pCode As Integer
            publishClientData = PublishClientDL.GetPublishClient(ClientGUID.ToString(), UserId)
            ' Only the first row is used. Its portal code goes to the delete twice, once as text
            ' and once as a number.
            pCode = publishClientData.Item(0).PublishCode
            ''Getting the physical path of the Client ID
            psPath = publishClientData.Item(0).Clientareadir.ToString()

            PublishClientDL.DeleteClientPortal(ClientGUID, pCode.ToString, pCode, UserId)

            ' A blank client-area path skips folder removal, leaving PhysicalFolderDeleted False
            ' so no catch block recreates anything.
            If psPath IsNot Nothing AndAlso psPath.Trim() <> String.Empty Then

                PhysicalFolderDeleted = DeletePhysicalFolder(psPath)

            End If

            ContextUtil.SetComplete()

        Catch ex As SqlClient.SqlException
            ContextUtil.SetAbort()

            If PhysicalFolderDeleted = True Then
                ' CreateDirectory also ensures the Compress sibling exists. A recreate can itself
                ' throw, and that new error then replaces the original.
                CreateDirectory(psPath)
            End If

            DMSLog = New DMSLogger(GetType(Clients))
            DMSLog.LogError(ex.Message, ex)

            If ex.Number = 99999 Then
                Throw New ApplicationException(ex.Message, ex)
            Else
                Throw New ApplicationException("Client Portal Delete Failed.", ex)
            End If
        Catch ex As Logging.DocumentException
            ContextUtil.SetAbort()

            If PhysicalFolderDeleted = True Then
                CreateDirectory(psPath)
            End If

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw ex
        Catch ex As Exception
            ContextUtil.SetAbort()

            If PhysicalFolderDeleted = True Then
                CreateDirectory(psPath)
            End If

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw New ApplicationException("Client Portal Delete Failed.", ex)
        Finally

            If Not IsNothing(PublishClientDL) Then
                PublishClientDL.Dispose()
                PublishClientDL = Nothing
            End If

            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Returns the allotted space in MB as the disk configuration reports it, used by Add and
    ''' Update against DiskCost.
    ''' </summary>
    Private Function GetAllotedDiskSpace(ByVal AccountID As Integer, ByVal UserID As String) As Double

        Dim DiskSpace As Double
        Dim DiskConfig As Business.Document.DiskConfiguration

        Try
            DiskConfig = New Business.Document.DiskConfiguration

            DiskSpace = DiskConfig.GetAllotedDiskSpace(AccountID, UserID)

            ' This vote is not final. The calling method's later SetComplete or SetAbort replaces
            ' it before the call returns.
            ContextUtil.SetComplete()
            Return DiskSpace

        Catch docApplicationException As Logging.DocumentException
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(docApplicationException.Message, docApplicationException)

            Throw docApplicationException
        Catch ex As Exception
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(PublishClient))
            DMSLog.LogError(ex.Message, ex)

            Throw New ApplicationException("Get Alloted Disk Space Faild.", ex)
        End Try

    End Function

    ''' <summary>
    ''' Casts no transaction vote. A failure only raises an exception, which Add catches and
    ''' ignores.
    ''' </summary>
    Private Sub CreateIndexServerCatalogue(ByVal accountID As Integer, ByVal indexPath As String)

        Try
            Dim org As MELRILIX.Document.Business.Organization.Organization = New MELRILIX.Document.Business.Organization.Organization()
            Dim cpIndexServer As MELRILIX.Document.Business.Clients.IndexServerAdmin.IndexServer = New MELRILIX.Document.Business.Clients.IndexServerAdmin.IndexServer()
            Dim dConfig As MELRILIX.Document.Entity.Organization.CatalogEntity = org.GetCatalogCreationInfo(True)

            cpIndexServer.Url = dConfig.WebserviceURL
            ' Calls are made with the default credentials of the running process.
            cpIndexServer.Credentials = System.Net.CredentialCache.DefaultCredentials

            ' The catalog indexes the parent of the client folder: "D:\Portals\C1" becomes
            ' "D:\Portals". A path without a backslash past position 0 is used unchanged.
            If indexPath <> String.Empty Then
                Dim lastPos As Integer = 0
                lastPos = indexPath.LastIndexOf("\")
                If lastPos > 0 Then
                    indexPath = indexPath.Substring(0, lastPos)
                End If
            End If

            ' One catalog per account: account 7 gives "CP_7". Every portal of that account shares
            ' this catalog name.
            Dim catalogName As String = "CP_" + accountID.ToString()

            With dConfig

                ' Trimming trailing backslashes stops a doubled separator. A Location of "E:\Cat\"
                ' with account 7 gives "E:\Cat\CP_7".
                .Location = .Location.TrimEnd("\"c)
                cpIndexServer.CreateCatalog(.Server, catalogName, .Location & "\" & catalogName, indexPath, .UserID, .Password)

            End With

        Catch ex As Logging.DocumentException
            DMSLog = New DMSLogger(GetType(ManageStorage))
            DMSLog.LogError(ex.Message, ex)

            Throw ex
        Catch ex As Exception

            DMSLog = New DMSLogger(GetType(ManageStorage))
            DMSLog.LogError(ex.Message, ex)

            Throw New ApplicationException("Indexing server catalog creation failed.", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Adds the parent of indexPath, trimmed the same way as in CreateIndexServerCatalogue, to the
    ''' account's existing "CP_" catalog instead of creating one.
    ''' </summary>
    Private Sub AddIndexingFolder(ByVal accountID As Integer, ByVal indexPath As String)

        Try
            Dim org As MELRILIX.Document.Business.Organization.Organization = New MELRILIX.Document.Business.Organization.Organization()
            Dim cpIndexServer As MELRILIX.Document.Business.Clients.IndexServerAdmin.IndexServer = New MELRILIX.Document.Business.Clients.IndexServerAdmin.IndexServer()
            Dim dConfig As MELRILIX.Document.Entity.Organization.CatalogEntity = org.GetCatalogCreationInfo(True)

            cpIndexServer.Url = dConfig.WebserviceURL
            cpIndexServer.Credentials = System.Net.CredentialCache.DefaultCredentials

            If indexPath <> String.Empty Then
                Dim lastPos As Integer = 0
                lastPos = indexPath.LastIndexOf("\")
                If lastPos > 0 Then
                    indexPath = indexPath.Substring(0, lastPos)
                End If
            End If

            With dConfig

                cpIndexServer.AddIndexingFolders(.Server, "CP_" + accountID.ToString, indexPath, .UserID, .Password)

            End With

        Catch ex As Logging.DocumentException
            DMSLog = New DMSLogger(GetType(ManageStorage))
            DMSLog.LogError(ex.Message, ex)

            Throw ex
        Catch ex As Exception

            DMSLog = New DMSLogger(GetType(ManageStorage))
            DMSLog.LogError(ex.Message, ex)

            Throw New ApplicationException("Indexing server folder creation failed.", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Fill the SmartTag Info
    ''' </summary>
    Private Function FillSmartTag(ByVal PublishCode As Integer, ByVal clientID As String, ByVal clientName As String, ByVal companyName As String) As Dictionary(Of String, String)
        ' The keys are the literal placeholders the notification text uses. Assigning through the
        ' indexer means a repeated key would replace its value rather than throw. Portal code 42
        ' maps "<Portal ID>" to "42".
        Dim SmartTags As New Dictionary(Of String, String)
        SmartTags("<Portal ID>") = CStr(PublishCode)
        SmartTags("<Client ID>") = clientID
        SmartTags("<Client Name>") = clientName
        SmartTags("<Company Name>") = companyName
        Return SmartTags
    End Function

End Class
