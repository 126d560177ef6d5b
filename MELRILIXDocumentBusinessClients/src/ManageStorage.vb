' Moves client document storage from one storage root to another inside a COM+ transaction, and
' reads per-company storage figures. MoveClient handles one client and MoveCompany loops over the
' clients found by an organization-code search. When VersionInfo reports "ASP", both first check
' free space in the target storage area. For each client, MoveDocumentFile copies the document
' version files and collaboration check-in files into root\clientGUID and books the disk usage in
' the global storage list; the caller then removes the client's log details, saves the new path
' and asks the index server to move its folders. Copy failures are written with InsertLogDetails
' and the partly filled target folder is removed, while fields such as isNotPermissionDenied,
' verInfo and folderAdminBL carry state from the public methods into the helpers and decide how
' the transaction is voted.
Imports System.IO
Imports System.EnterpriseServices

Imports MELRILIX.Document.Logging
Imports MELRILIX.Document.Business
Imports MELRILIX.Document.Business.Admin
Imports MELRILIX.Document.Business.EmailNotification
Imports MELRILIX.Document.Entity.EmailNotification
Imports MELRILIX.Document.Business.Configuration
Imports MELRILIX.Document.Business.FileIO
Imports MELRILIX.Document.Business.Document

Imports MELRILIX.Document.Entity.Client
Imports MELRILIX.Document.Entity.Admin
Imports MELRILIX.Document.Entity.Organization
Imports MELRILIX.Document.Entity.Document


''' <summary>
''' Each public call joins the caller's COM+ transaction or starts one at read-committed isolation,
''' and votes through ContextUtil.SetComplete or SetAbort. State passes between a public method and
''' its helpers through the fields below rather than through parameters, so calls on one instance
''' need to run one at a time.
''' </summary>
<Serializable(), Transaction(TransactionOption.Required, isolation:=TransactionIsolationLevel.ReadCommitted)> _
Public Class ManageStorage
    Inherits ServicedComponent

#Region " Variables declarations "

    Dim _companyStorageEntity As CompanyStorageEntity
    Dim _companyStorageList As CompanyStorageList
    ''' <summary>
    ''' Shared data access object that several methods assign anew; GetCompanytStorageList clears it
    ''' in its Finally block, while InsertLogDetails, DeleteLogDetails and UpdateCompanyStoragePath
    ''' use a local one instead.
    ''' </summary>
    Dim managedStorageDL As MELRILIX.Document.DAL.ClientDAL.ManageStorageDALC
    Dim dmsLog As DMSLogger
    Dim winFileBL As WinFile

    Dim clientBL As Clients
    Dim clientEntity As ClientDocumentEntity
    Dim clientEntityList As ClientDocumentEntityList

    ''' <summary>
    ''' MoveDocumentFile sets this False on a permission failure. MoveDocumentVersionFile and
    ''' MoveCollaborationDocument set it False on a permission failure and on any copy failure in
    ''' Client mode. Only MoveClient resets it to True, and MoveClient's catch blocks and
    ''' MoveCompany's general catch vote SetAbort only while it is True.
    ''' </summary>
    Dim isNotPermissionDenied As Boolean
    ''' <summary>
    ''' Must be assigned before GetGlobalStorageList runs, since that helper reads it to choose
    ''' between the ASP and non-ASP storage lists; MoveClient, MoveCompany and UpdateGlobalStorage
    ''' assign it first.
    ''' </summary>
    Dim verInfo As VersionInfo
    Dim globalStorageEntity As GlobalStorageEntity
    ''' <summary>
    ''' Assigned by GetGlobalStorageList and then used by UpdateGlobalStorage to save the list, so
    ''' the save goes through the same object that loaded it.
    ''' </summary>
    Dim folderAdminBL As FolderAdmin

#End Region

#Region " Get Company Storage List "

    ''' <summary>
    ''' Loads the storage figures for an account and office through the data layer and votes commit;
    ''' on failure it votes abort and logs before rethrowing.
    ''' </summary>
    Public Function GetCompanytStorageList(ByVal accountID As Integer, ByVal officeID As Integer, ByVal userId As String) As CompanyStorageList

        Try
            _companyStorageList = New CompanyStorageList
            managedStorageDL = New MELRILIX.Document.DAL.ClientDAL.ManageStorageDALC
            _companyStorageList = managedStorageDL.GetCompanyStorageList(accountID, officeID, userId)
            ContextUtil.SetComplete()
            Return (_companyStorageList)
        Catch dex As DocumentException
            ContextUtil.SetAbort()
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            ' A DocumentException leaves as the same object, so callers can still catch it by
            ' type; any other exception is wrapped in an ApplicationException.
            Throw dex
        Catch ex As Exception
            ContextUtil.SetAbort()
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Get Company Storage List Failed.", ex)
        Finally
            ' Runs on success and on both rethrow paths, dropping the data object and logger held
            ' in fields so the next call starts fresh.
            If (Not IsNothing(managedStorageDL)) Then
                managedStorageDL = Nothing
            End If
            If (Not IsNothing(dmsLog)) Then
                dmsLog = Nothing
            End If
        End Try
    End Function

#End Region

#Region " Move Client Storage "

    ''' <summary>
    ''' Moves one client's documents to newStoragePath\clientGUID. message is written only when
    ''' nothing was created, as "Not Created"; on success it keeps whatever the caller passed in.
    ''' Errors come back as a DocumentException carrying the helper's message, or as an
    ''' ApplicationException naming the client.
    ''' </summary>
    Public Sub MoveClient(ByVal clientGUID As String, ByVal newStoragePath As String, ByRef message As String, ByVal userID As String)
        ' Reset for each client move so a False left by an earlier failure on this instance cannot
        ' suppress the abort vote.
        isNotPermissionDenied = True

        Dim availableDiskSpace As Double
        Dim oldStoragePath As String = String.Empty
        Dim clientEntity As ClientDocumentEntity
        Dim isCreated As Boolean = False

        Dim storageEntity As GlobalStorageEntity
        Dim storageEntityList As GlobalStorageList
        Dim clientName As String = String.Empty
        Dim totalUsedDSpace As Double
        Dim accountID As Integer
        Dim globalSerialNo As Integer
        Dim officeID As Integer
        Dim isFileMoved As Boolean

        Try

            verInfo = New VersionInfo()
            clientEntity = New ClientDocumentEntity()
            clientBL = New Clients
            ' When no client record comes back, oldStoragePath stays empty and accountID and
            ' officeID stay 0, and those defaults flow into the later calls.
            clientEntity = clientBL.GetClientDocumentInfo(clientGUID.ToString(), userID)
            If Not clientEntity Is Nothing Then
                oldStoragePath = clientEntity.DocumentPath.Trim()
                accountID = clientEntity.AccountID()
                clientName = clientEntity.Name1()
                officeID = clientEntity.OfficeID
            End If

            storageEntityList = GetGlobalStorageList(accountID, officeID)
            ' Only the "ASP" version checks space; in other versions totalUsedDSpace stays 0.
            If verInfo.GetDocumentVersion() = "ASP" Then
                totalUsedDSpace = GetClientUsedDiskSpace(clientGUID, userID)
                ' The storage area is found by stripping the last two segments from
                ' newStoragePath, so newStoragePath must contain at least two backslashes.
                storageEntity = GetAvailableDiskSpace(newStoragePath, storageEntityList)

                If Not storageEntity Is Nothing Then
                    If storageEntity.DiskSize() > storageEntity.DiskSizeUsed() Then
                        ' Free space is DiskSize minus DiskSizeUsed, for example 500 and 480 give
                        ' 20. If the area is not found or is already full, availableDiskSpace
                        ' stays 0.
                        availableDiskSpace = Val(storageEntity.DiskSize() - storageEntity.DiskSizeUsed())
                    End If
                End If

                ' With 20 free and a client using 25.50 this throws before any file is touched; a
                ' client using 0 passes even with 0 free.
                If availableDiskSpace < totalUsedDSpace Then
                    Throw New DocumentException("Target storage area does not have enough space for existing client storage.")
                End If
            End If


            ' Exact, case-sensitive string comparison with the folder this move would create, so
            ' newStoragePath must be passed without a trailing backslash. For example, a client
            ' already at D:\Docs\1234\{guid} moved to D:\Docs\1234 copies nothing and counts as
            ' created.
            If oldStoragePath <> newStoragePath & "\" & clientGUID Then
                ' conType "Client" makes a generic copy failure throw at once rather than return
                ' False. globalSerialNo is filled by reference with the new area's serial number
                ' but is not read again here.
                isFileMoved = Me.MoveDocumentFile(clientGUID, newStoragePath, "Client", oldStoragePath, totalUsedDSpace, globalSerialNo, accountID, officeID, userID)
                If isFileMoved Then
                    ' Runs only after all copies succeeded: the client's earlier failure rows go
                    ' before the stored path is switched. UpdateNewStoragePath deletes the copied
                    ' folder itself if its update fails.
                    Me.DeleteLogDetails(New Guid(clientGUID))
                    Me.UpdateNewStoragePath(clientGUID, newStoragePath, oldStoragePath, userID)
                    Try
                        ' An index server failure is swallowed, so the file copy and path update
                        ' stand but isCreated stays False and the caller gets "Not Created".
                        Me.MoveIndex(accountID, newStoragePath, oldStoragePath)
                        isCreated = True
                    Catch ex As Exception

                    End Try
                End If
            ElseIf oldStoragePath = newStoragePath & "\" & clientGUID Then
                isCreated = True
            End If


            ' Commit vote for the whole move, cast even when the index move failed, since that
            ' case is reported only through message.
            ContextUtil.SetComplete()
            If Not isCreated Then
                message = "Not Created"
            End If

        Catch dex As DocumentException
            ' As below, no abort vote after a permission or copy failure in a helper, which has
            ' already logged it and voted commit.
            If isNotPermissionDenied Then
                ContextUtil.SetAbort()
            End If
            ' Removes whatever was copied to the client's target folder before the error, unless
            ' that folder is the one the client is stored in.
            If oldStoragePath <> newStoragePath & "\" & clientGUID AndAlso Directory.Exists(System.IO.Path.Combine(newStoragePath, clientGUID)) Then
                Me.deleteClientMovedFiles(System.IO.Path.Combine(newStoragePath, clientGUID))
            End If
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            ' The rethrown exception carries dex.Message only, so the caller sees texts such as
            ' the not-enough-space message directly.
            Throw New DocumentException(dex.Message)
        Catch ex As Exception
            If isNotPermissionDenied Then
                ContextUtil.SetAbort()
            End If
            If oldStoragePath <> newStoragePath & "\" & clientGUID AndAlso Directory.Exists(System.IO.Path.Combine(newStoragePath, clientGUID)) Then
                Me.deleteClientMovedFiles(System.IO.Path.Combine(newStoragePath, clientGUID))
            End If
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Move Client (" & clientName & ") Failed.", ex)
        End Try
    End Sub

#End Region

#Region " Move Company Storage "

    ''' <summary>
    ''' Moves every client returned for the organization code to newStoragePath\clientGUID, then
    ''' records the new company path and moves the index folders. A client whose copy fails is
    ''' skipped and the loop goes on; the outcome is reported through message or a
    ''' DocumentException, as worked out after the loop.
    ''' </summary>
    Public Sub MoveCompany(ByVal organizationCode As String, ByVal officeID As Integer, ByVal newStoragePath As String, ByRef message As String, ByVal userID As String)

        Dim accountID As Integer
        Dim clientIndex As Integer
        Dim clientGUID As String
        Dim totalUsedDSpace As Double
        Dim iscompanyCreated As Boolean = False
        Dim isFileMoved As Boolean
        Dim storageEntity As GlobalStorageEntity
        Dim storageEntityList As GlobalStorageList

        Dim isCreate As Boolean = True
        Dim oldCompanyPath As String = String.Empty
        Dim isDbUpdate As Boolean = False
        Dim isCreateFailed As Boolean = False
        Dim isError As Boolean = True
        Dim globalSerialNo As Integer
        Dim clientPath As String
        Dim availableDiskSpace As Double
        Dim companyStorageEntity As CompanyStorageEntity
        Dim storageAreaList As StorageAreaList
        Dim storageArea As MELRILIX.Document.Business.Organization.StorageArea

        Try
            verInfo = New VersionInfo()
            clientEntity = New ClientDocumentEntity()
            clientEntity.ClientID = ""
            clientEntity.Name1 = ""
            clientEntity.ClientGUID = Guid.Empty.ToString()
            clientEntityList = New ClientDocumentEntityList()
            clientBL = New Clients()
            storageArea = New MELRILIX.Document.Business.Organization.StorageArea()
            Dim offset As Integer = organizationCode.LastIndexOf("-")
            ' accountID is the organization code before its last hyphen, converted implicitly, for
            ' example "1234-5" gives 1234. A code without a hyphen makes LastIndexOf return -1 and
            ' Substring throw.
            accountID = organizationCode.Substring(0, offset)
            storageAreaList = storageArea.GetStorageAreaList(officeID, organizationCode, userID)
            If Not storageAreaList Is Nothing Then
                If storageAreaList.Count > 0 Then
                    ' The first storage area with StorageType "1" supplies the old company path
                    ' passed to MoveIndex; if none matches it stays empty.
                    For intCtr As Integer = 0 To storageAreaList.Count - 1
                        If (storageAreaList(intCtr).StorageType = "1") Then
                            oldCompanyPath = storageAreaList(intCtr).StorageAreaPath.ToString
                            Exit For
                        End If
                    Next
                End If
            End If
            ' The search entity has an empty ID, an empty name and Guid.Empty, and the search type
            ' is by organization code.
            clientEntityList = clientBL.GetClientList(organizationCode, officeID, clientEntity, SearchTypes.OrganizationCode, userID, "")

            storageEntityList = GetGlobalStorageList(accountID, officeID)

            If Not storageEntityList Is Nothing Then
                If storageEntityList.Count > 0 Then
                    ' The target area's serial number is read up front so UpdateCompanyStoragePath
                    ' has one even when no client needs copying; each successful MoveDocumentFile
                    ' call overwrites it through its ByRef argument.
                    storageEntity = storageEntityList.FindEntityByStorageAreaPath(GetStoragePath(newStoragePath))
                    globalSerialNo = storageEntity.SerialNo
                End If
            End If

            If Not clientEntityList Is Nothing AndAlso clientEntityList.Count > 0 Then
                If verInfo.GetDocumentVersion() = "ASP" Then
                    companyStorageEntity = GetCompanyDiskSpaceUsed(accountID, officeID, organizationCode)

                    If Not companyStorageEntity Is Nothing Then
                        If (companyStorageEntity.DiskSpaceUsed > 0) Then
                            ' The company total is divided by 1024 once, where each client's
                            ' DiskCost is divided twice, for example 3,072 gives 3.00. It stays 0
                            ' when the company is not found or uses nothing.
                            totalUsedDSpace = Format((companyStorageEntity.DiskSpaceUsed / 1024), "#.00")
                        End If
                    End If

                    storageEntity = GetAvailableDiskSpace(newStoragePath, storageEntityList)

                    If Not storageEntity Is Nothing Then
                        If storageEntity.DiskSize() > storageEntity.DiskSizeUsed() Then
                            availableDiskSpace = Val(storageEntity.DiskSize() - storageEntity.DiskSizeUsed())
                        End If
                    End If

                    ' A single check against the whole company total runs before the loop; if it
                    ' fails, no client is moved.
                    If availableDiskSpace < totalUsedDSpace Then
                        Throw New DocumentException("Target storage area does not have enough space for existing client storage.")
                    End If
                End If

                For clientIndex = 0 To clientEntityList.Count - 1
                    clientGUID = clientEntityList(clientIndex).ClientGUID()
                    clientPath = clientEntityList(clientIndex).DocumentPath.Trim
                    ' Each client's own DiskCost, in bytes, is scaled to MB as in
                    ' GetClientUsedDiskSpace and replaces the company total as the amount booked
                    ' for that client, for example 1,572,864 gives 1.50.
                    totalUsedDSpace = Format((clientEntityList(clientIndex).DiskCost / 1024 / 1024), "#.00")

                    ' Clients already at newStoragePath\clientGUID are not copied again but still
                    ' count as created.
                    If clientPath <> newStoragePath & "\" & clientGUID Then

                        ' conType "Company" lets a generic copy failure come back as False instead
                        ' of an exception, so one bad client does not stop the others; permission
                        ' failures still throw and end the whole move.
                        isFileMoved = MoveDocumentFile(clientGUID, newStoragePath, "Company", clientPath, totalUsedDSpace, globalSerialNo, accountID, officeID, userID)

                        If isFileMoved Then

                            Me.DeleteLogDetails(New Guid(clientGUID))
                            Me.UpdateNewStoragePath(clientGUID, newStoragePath, clientPath, userID)
                            iscompanyCreated = True
                        Else
                            ' The client keeps its old path in the database, and MoveDocumentFile
                            ' has already removed its partial target folder.
                            isCreateFailed = True
                        End If
                        isCreate = True
                    ElseIf clientPath = newStoragePath & "\" & clientGUID Then
                        iscompanyCreated = True
                    End If
                Next
            Else
                ' With no clients, only the root folder is created, including any missing parents,
                ' and the company path is updated below.
                iscompanyCreated = True
                If (Directory.Exists(newStoragePath) = False) Then
                    System.IO.Directory.CreateDirectory(newStoragePath)
                End If
            End If

            If iscompanyCreated Then
                ' The serial number picks the storage area whose StorageName is saved with the
                ' company path.
                storageEntity = storageEntityList.FindEntityBySerialNo(globalSerialNo)
                Me.UpdateCompanyStoragePath(organizationCode, officeID, newStoragePath, globalSerialNo, storageEntity.StorageName, userID)
                Try
                    ' As in MoveClient, an index failure is swallowed and only leaves isDbUpdate
                    ' False.
                    Me.MoveIndex(accountID, newStoragePath, oldCompanyPath)
                    isDbUpdate = True
                Catch ex As Exception

                End Try
            End If

            ContextUtil.SetComplete()

            ' Some clients failed but the database was updated: an exception is thrown below.
            ' Nothing failed but the update or index move did not happen: "Not Created". Failures
            ' without the update: "CreateFailed". Full success leaves message as passed in.
            If isCreateFailed And isDbUpdate Then
                isError = False
                ' Thrown after the commit vote and caught by this method's own catch, where
                ' isError False skips SetAbort. The moved clients' updates keep the commit vote
                ' while the caller still gets an error.
                Throw New DocumentException("Some of the clients move failed.")
            ElseIf (Not isDbUpdate And Not isCreateFailed) Then
                message = "Not Created"

            ElseIf Not isDbUpdate And isCreateFailed Then
                message = "CreateFailed"

            End If

        Catch dex As DocumentException
            ' isError starts True, so any other DocumentException, such as the not-enough-space
            ' check, votes abort.
            If isError Then
                ContextUtil.SetAbort()
            End If

            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException(dex.Message)
        Catch UnauthorizedAccess As UnauthorizedAccessException
            ' A permission error raised directly in this method is logged and converted to a
            ' DocumentException with no abort vote.
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(UnauthorizedAccess.Message, UnauthorizedAccess)
            Throw New DocumentException(UnauthorizedAccess.Message)
        Catch ex As Exception
            If isNotPermissionDenied Then
                ContextUtil.SetAbort()
            End If
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Move Company Failed.", ex)
        End Try


    End Sub
#End Region

#Region " Move Document File "

    ''' <summary>
    ''' Copies one client's files into newStoragePath\clientGUID and returns True only when every
    ''' version copy and every collaboration copy succeeded. On success it also books the usage
    ''' through UpdateGlobalStorage and hands back the target area's serial number through
    ''' newPathSlNo; on failure the target folder is deleted and newPathSlNo is left unchanged.
    ''' </summary>
    Private Function MoveDocumentFile(ByVal clientGUID As String, ByVal newStoragePath As String, ByVal conType As String, ByVal oldStoragePath As String, ByVal usedDiskSpace As Double, ByRef newPathSlNo As Integer, ByVal accountID As Integer, ByVal officeID As Integer, ByVal userID As String) As Boolean
        Dim fileIndex As Integer
        Dim docSrvBl As DocumentServices
        Dim documentGUID As String
        Dim docMetaDataEntityList As DocumentMetaDataEntityList
        Dim folderNameIndex As Integer
        Dim serverPathIndex As Integer
        Dim isFilesCopied As Boolean = True
        Dim isFilesVerCopied As Boolean = True
        Dim isFilesCollabCopied As Boolean = True
        Dim filesPath As String
        Dim oldParentPath As String
        Dim newParentPath As String
        Try

            If newStoragePath Is Nothing OrElse newStoragePath = String.Empty Then
                Throw New ApplicationException("New storage path required.")
            End If
            ' newStoragePath is ByVal, so appending the GUID here changes only the local copy; the
            ' caller's root is recovered below as newParentPath.
            newStoragePath &= "\" & clientGUID
            If Not Directory.Exists(newStoragePath) Then
                Directory.CreateDirectory(newStoragePath)
            End If

            docMetaDataEntityList = New DocumentMetaDataEntityList()
            docSrvBl = New DocumentServices()
            docMetaDataEntityList = docSrvBl.GetDocumentByClient(clientGUID, userID)
            If (Not docMetaDataEntityList Is Nothing AndAlso docMetaDataEntityList.Count > 0) Then
                For fileIndex = 0 To docMetaDataEntityList.Count - 1
                    ' Documents with InCasewareFolder True are skipped entirely.
                    If docMetaDataEntityList(fileIndex).InCasewareFolder = False Then
                        ' Type "H" is skipped, and Type "S" with Status "S" is skipped but counted
                        ' as copied; every other document has all its versions copied.
                        If docMetaDataEntityList(fileIndex).Type <> "H" AndAlso Not (docMetaDataEntityList(fileIndex).Type = "S" And docMetaDataEntityList(fileIndex).Status = "S") Then
                            filesPath = docMetaDataEntityList(fileIndex).StaticPath
                            documentGUID = docMetaDataEntityList(fileIndex).DocumentGuid
                            isFilesVerCopied = MoveDocumentVersionFile(documentGUID, clientGUID, newStoragePath, conType, userID)
                            ' A failed document does not stop the loop; the result is gathered in
                            ' isFilesCopied and decided after the collaboration copy.
                            If Not isFilesVerCopied Then
                                isFilesCopied = False
                            End If
                        ElseIf docMetaDataEntityList(fileIndex).Type = "S" And docMetaDataEntityList(fileIndex).Status = "S" Then
                            isFilesVerCopied = True
                        End If
                    End If
                Next
            Else
                isFilesVerCopied = True
            End If
            ' oldStoragePath needs at least one backslash; without one LastIndexOf gives -1 and
            ' Substring throws. oldParentPath is the parent of the old client folder, for
            ' example "D:\Data\Docs\1234\{guid}" gives "D:\Data\Docs\1234".
            serverPathIndex = oldStoragePath.LastIndexOf("\")
            oldParentPath = oldStoragePath.Substring(0, serverPathIndex)
            folderNameIndex = newStoragePath.LastIndexOf("\")
            ' Cutting the last segment from the extended path gives back the caller's root, for
            ' example D:\Data\Docs\1234\{guid} gives D:\Data\Docs\1234.
            newParentPath = newStoragePath.Substring(0, folderNameIndex)

            ' Runs even after a version copy failed, so its own failures are logged too before the
            ' folder is removed.
            isFilesCollabCopied = MoveCollaborationDocument(clientGUID, newStoragePath, conType, userID)

            ' Removes the whole target folder when either copy step failed, taking the partial
            ' copy away with it.
            If (Not isFilesCopied OrElse Not isFilesCollabCopied) Then
                If Directory.Exists(newStoragePath) Then
                    Me.deleteClientMovedFiles(newStoragePath)
                End If
            End If
            If ((isFilesCopied = True) AndAlso (isFilesCollabCopied = True)) Then
                ' Usage is booked only after every copy succeeded; UpdateGlobalStorage reduces
                ' both parent paths to storage areas.
                newPathSlNo = UpdateGlobalStorage(newParentPath, oldParentPath, usedDiskSpace, accountID, officeID, userID)
            End If

            If (Not isFilesCopied OrElse Not isFilesCollabCopied) Then
                isFilesVerCopied = False
            End If
            ' Equal to isFilesCopied AndAlso isFilesCollabCopied, since isFilesVerCopied is only
            ' ever set True or mirrors a result already folded into isFilesCopied.
            MoveDocumentFile = isFilesVerCopied

        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Move document file failed.", dex)

        Catch UnauthorizedAccess As UnauthorizedAccessException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(UnauthorizedAccess.Message, UnauthorizedAccess)
            ' Raised here by steps such as CreateDirectory; the flag and the SetComplete below
            ' keep MoveClient's catch from voting abort.
            isNotPermissionDenied = False
            ' No single document is involved, so the client GUID fills both GUID arguments,
            ' version is 0 and the target folder is logged as the name; Mid keeps the first 400
            ' characters of the message.
            Me.InsertLogDetails(New Guid(clientGUID), New Guid(clientGUID), Mid(UnauthorizedAccess.Message, 1, 400), 0, newStoragePath)

            ContextUtil.SetComplete()
            Throw New DocumentException("Move document file failed.", UnauthorizedAccess)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Move document file failed.", ex)
        End Try
    End Function

#End Region

#Region " Move Version Document File "

    ''' <summary>
    ''' Copies every version file of one document into the client's target folder. Returns False
    ''' only when a copy failed with a non-permission error in Company mode; in Client mode, and on
    ''' any permission error, it logs, deletes the target folder, votes commit and throws instead.
    ''' </summary>
    Private Function MoveDocumentVersionFile(ByVal documentGUID As String, ByVal clientGUID As String, ByVal NewStoragePath As String, ByVal conType As String, ByVal userID As String) As Boolean
        Dim verIndex As Integer
        Dim versionEntityList As DocumentVersionEntityList
        Dim docServices As DocumentServices
        Dim newPath As String
        Dim versionPath As String
        Dim versionNumber As Integer
        Dim versionFileName As String
        Dim oldPath As String
        Dim isCopied As Boolean = True
        Try
            versionEntityList = New DocumentVersionEntityList
            docServices = New DocumentServices()
            versionEntityList = docServices.GetDocumentVersion(documentGUID, 0, userID)
            For verIndex = 0 To versionEntityList.Count - 1
                versionPath = versionEntityList(verIndex).StaticPath()
                versionFileName = versionEntityList(verIndex).FileName()
                ' The source is each version's StaticPath plus FileName; the target keeps the same
                ' file name directly in the client folder, with no subfolders.
                oldPath = System.IO.Path.Combine(versionPath, versionFileName)
                newPath = System.IO.Path.Combine(NewStoragePath, versionFileName)
                versionNumber = versionEntityList(verIndex).VersionNumber

                Try
                    ' An existing target file is kept, so a repeated move skips files already
                    ' copied, and two versions sharing a file name leave only the first copy.
                    If Not (System.IO.File.Exists(newPath)) Then
                        File.Copy(oldPath, newPath)
                    End If
                Catch UnauthorizedAccess As UnauthorizedAccessException
                    dmsLog = New DMSLogger(GetType(ManageStorage))
                    dmsLog.LogError(UnauthorizedAccess.Message, UnauthorizedAccess)
                    ' A permission error ends the move in both modes; the thrown DocumentException
                    ' is caught again below and rewrapped.
                    isNotPermissionDenied = False
                    Me.InsertLogDetails(New Guid(clientGUID), New Guid(documentGUID), Mid(UnauthorizedAccess.Message, 1, 400), versionNumber, versionFileName)
                    If Directory.Exists(NewStoragePath) Then
                        Me.deleteClientMovedFiles(NewStoragePath)
                    End If
                    ContextUtil.SetComplete()
                    Throw New DocumentException("Move version document file failed.", UnauthorizedAccess)
                Catch ex As Exception
                    dmsLog = New DMSLogger(GetType(ManageStorage))
                    dmsLog.LogError(ex.Message, ex)
                    ' The failure row records the version number and file name, then the target
                    ' folder is removed; in Company mode the loop goes on with the next version.
                    isCopied = False
                    Me.InsertLogDetails(New Guid(clientGUID), New Guid(documentGUID), Mid(ex.Message, 1, 400), versionNumber, versionFileName)
                    If Directory.Exists(NewStoragePath) Then
                        Me.deleteClientMovedFiles(NewStoragePath)
                    End If
                    If (conType = "Client") Then
                        isNotPermissionDenied = False
                        ContextUtil.SetComplete()
                        Throw New DocumentException("Move version document file failed.", ex)
                    End If
                End Try
            Next
            MoveDocumentVersionFile = isCopied
        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Move version document file failed.", dex)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Move version document file failed.", ex)
        End Try

    End Function

#End Region

#Region " Insert Log Details "

    ''' <summary>
    ''' Writes one failure row through a local data object, keyed by client and document GUID with
    ''' the version and name. The copy helpers call it before voting commit or returning False.
    ''' </summary>
    Private Sub InsertLogDetails(ByVal clientGUID As Guid, ByVal documentGUID As Guid, ByVal errorMessage As String, ByVal version As Integer, ByVal documentName As String)
        Try

            Dim managedStorageDL As New MELRILIX.Document.DAL.ClientDAL.ManageStorageDALC
            managedStorageDL.InsertLogDetails(clientGUID, documentGUID, errorMessage, version, documentName)
        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Insert Log File Failed.", dex)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Insert Log File Failed.", ex)
        End Try
    End Sub

#End Region

#Region " Delete Log Details "

    ''' <summary>
    ''' Removes the client's stored failure rows; MoveClient and MoveCompany call it only after all
    ''' of a client's files were copied.
    ''' </summary>
    Private Sub DeleteLogDetails(ByVal clientGUID As Guid)
        Try

            Dim managedStorageDL As New MELRILIX.Document.DAL.ClientDAL.ManageStorageDALC
            managedStorageDL.DeleteLogDetails(clientGUID)
        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Delete Log File Failed.", dex)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Delete Log File Failed.", ex)
        End Try
    End Sub

#End Region

#Region " Update New Storage Path "

    ''' <summary>
    ''' Passes the root path, not root\clientGUID, to the data layer for the client. If that fails,
    ''' the copied folder at root\clientGUID is deleted so no copy is left where the database does
    ''' not point.
    ''' </summary>
    Private Sub UpdateNewStoragePath(ByVal clientGUID As String, ByVal newStoragePath As String, ByVal oldStoragePath As String, ByVal userID As String)
        Try
            managedStorageDL = New MELRILIX.Document.DAL.ClientDAL.ManageStorageDALC
            managedStorageDL.UpdateNewStoragePath(New Guid(clientGUID), newStoragePath, userID)

        Catch docEx As DocumentException
            If Directory.Exists(System.IO.Path.Combine(newStoragePath, clientGUID)) Then
                Me.deleteClientMovedFiles(System.IO.Path.Combine(newStoragePath, clientGUID))
            End If
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(docEx.Message, docEx)
            Throw New DocumentException("Update New Storage Path Failed.", docEx)
        Catch ex As Exception
            If Directory.Exists(System.IO.Path.Combine(newStoragePath, clientGUID)) Then
                Me.deleteClientMovedFiles(System.IO.Path.Combine(newStoragePath, clientGUID))
            End If
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Update New Storage Path Failed.", ex)
        End Try
    End Sub

#End Region

#Region " Update Company Storage Path "

    ''' <summary>
    ''' Saves the company's new root path with the storage area's serial number and name through the
    ''' data layer; MoveCompany calls it once, after the client loop.
    ''' </summary>
    Private Sub UpdateCompanyStoragePath(ByVal organizationCode As String, ByVal officeID As Integer, ByVal newStoragePath As String, ByVal pathSlNo As Integer, ByVal pathName As String, ByVal userID As String)
        Try
            Dim managedStorageDL As New MELRILIX.Document.DAL.ClientDAL.ManageStorageDALC
            managedStorageDL.UpdateCompanyStoragePath(organizationCode, officeID, newStoragePath, pathSlNo, pathName, userID)
        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Update Company Storage Path Failed.", dex)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Update Company Storage Path Failed.", ex)
        End Try
    End Sub
#End Region

#Region " Get Company Storage Used "

    ''' <summary>
    ''' Finds the company's usage record among all companies of the account and office, read with an
    ''' empty user ID. An empty or missing list raises an error, and MoveCompany checks the returned
    ''' entity for Nothing.
    ''' </summary>
    Private Function GetCompanyDiskSpaceUsed(ByVal accountID As Integer, ByVal officeID As Integer, ByVal organizationCode As String) As CompanyStorageEntity
        Try
            Dim companyEntity As New CompanyStorageEntity
            Dim companyEntityList As New CompanyStorageList
            managedStorageDL = New MELRILIX.Document.DAL.ClientDAL.ManageStorageDALC
            companyEntityList = managedStorageDL.GetCompanyStorageList(accountID, officeID, "")

            If Not companyEntityList Is Nothing AndAlso companyEntityList.Count > 0 Then
                companyEntity = companyEntityList.FindEntityByCompanyCodeandOfficeID(organizationCode, officeID)
            Else
                Throw New ApplicationException("No companies found.")
            End If

            Return companyEntity
        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Get Company Disk Space Used Failed.", dex)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Get Company Disk Space Used Failed.", ex)
        End Try
    End Function

#End Region

#Region " Get Client UsedDiskSpace "

    ''' <summary>
    ''' Reads the client's DiskCost, taken as bytes, and scales it to MB with two decimals; returns
    ''' 0 when the client is not found or DiskCost is not positive. It also overwrites the
    ''' clientEntity and clientBL fields.
    ''' </summary>
    Private Function GetClientUsedDiskSpace(ByVal clientGUID As String, ByVal userID As String) As Double
        Try
            clientEntity = New ClientDocumentEntity()
            Dim clientUsedDiskSpace As Double
            clientBL = New Clients()
            clientEntity = clientBL.GetClientDocumentInfo(clientGUID, userID)
            If Not clientEntity Is Nothing Then
                If clientEntity.DiskCost() > 0 Then
                    ' Format yields a string that converts back to Double, for example 5,242,880
                    ' gives "5.00" and then 5.0.
                    clientUsedDiskSpace = Format((clientEntity.DiskCost() / 1024 / 1024), "#.00")
                End If
            End If

            GetClientUsedDiskSpace = clientUsedDiskSpace

        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Get Client DocumentInfo Failed.", dex)

        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Get Client DocumentInfo Failed.", ex)
        End Try
    End Function

#End Region

#Region " Get Available Disk Space "

    ''' <summary>
    ''' Returns the global storage entry whose path matches newStoragePath with its last two
    ''' segments removed, or Nothing when the list is Nothing or empty.
    ''' </summary>
    Private Function GetAvailableDiskSpace(ByVal newStoragePath As String, ByVal globalStorageList As GlobalStorageList) As GlobalStorageEntity

        Try
            If Not globalStorageList Is Nothing AndAlso globalStorageList.Count > 0 Then
                Dim folderNameIndex As Integer
                Dim serverPathIndex As Integer
                Dim newFolderName As String
                Dim newServerPath As String


                ' For example D:\Data\Docs\1234 gives D:\Data\Docs and then D:\Data, the same
                ' result as GetStoragePath; a path with fewer than two backslashes throws.
                folderNameIndex = newStoragePath.LastIndexOf("\")
                newFolderName = newStoragePath.Substring(0, folderNameIndex)
                serverPathIndex = newFolderName.LastIndexOf("\")
                newServerPath = newFolderName.Substring(0, serverPathIndex)

                Return globalStorageList.FindEntityByStorageAreaPath(newServerPath)
            Else
                Return Nothing
            End If

        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Get Available Disk Space Failed.", dex)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Get Available Disk Space Failed.", ex)
        End Try

    End Function

#End Region

#Region " Move "

    ''' <summary>
    ''' Moves every file directly inside sourcePath into destinationPath under the same name, then
    ''' removes sourcePath. File.Move throws if the target name exists, and the final
    ''' Directory.Delete needs sourcePath to be empty, so subfolders make it fail.
    ''' </summary>
    Private Sub MoveDeletedFilestoSource(ByVal sourcePath As String, ByVal destinationPath As String)
        Dim files As String()
        Dim file As String

        Try
            files = Directory.GetFiles(sourcePath)

            For Each file In files
                If (System.IO.File.Exists(file)) Then
                    Dim fileName As String = System.IO.Path.GetFileName(file)
                    System.IO.File.Move(System.IO.Path.Combine(sourcePath, fileName), System.IO.Path.Combine(destinationPath, fileName))
                End If
            Next
            System.IO.Directory.Delete(sourcePath)

        Catch docEx As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(docEx.Message, docEx)
            Throw New DocumentException("Error during file delete to the specified path.", docEx)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Error during file delete to the specified path.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' For each entry in destinationPath, deletes the files directly inside it when it is a folder,
    ''' then deletes the entry; destinationPath itself stays. Directory.Delete is not recursive, so
    ''' each subfolder must have no subfolders of its own.
    ''' </summary>
    Private Sub deleteCompanyMovedFiles(ByVal destinationPath As String)
        Dim file As String
        Dim allFiles As String()
        Dim dir As String
        Dim allDirectories As String()
        Try
            'delete companyfiles
            allDirectories = System.IO.Directory.GetFileSystemEntries(destinationPath)

            For Each dir In allDirectories
                If (Directory.Exists(dir)) Then
                    allFiles = System.IO.Directory.GetFiles(dir)
                    For Each file In allFiles
                        If (System.IO.File.Exists(file)) Then
                            System.IO.File.Delete(file)
                        End If
                    Next

                End If
                System.IO.Directory.Delete(dir)
            Next

        Catch docEx As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(docEx.Message, docEx)
            Throw New DocumentException("Error during file delete to the specified path.", docEx)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Error during file delete to the specified path.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the files directly inside destinationPath and then the folder itself. The copy
    ''' helpers write files straight into the client folder, so this clears the folders they create;
    ''' a subfolder would make the non-recursive Directory.Delete throw.
    ''' </summary>
    Private Sub deleteClientMovedFiles(ByVal destinationPath As String)
        Dim file As String
        Dim allFiles As String()

        Try
            allFiles = System.IO.Directory.GetFiles(destinationPath)
            For Each file In allFiles
                If (System.IO.File.Exists(file)) Then
                    System.IO.File.Delete(file)
                End If
            Next

            'delete client moved files
            System.IO.Directory.Delete(destinationPath)

        Catch docEx As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(docEx.Message, docEx)
            Throw New DocumentException("Error during file delete to the specified path.", docEx)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Error during file delete to the specified path.", ex)
        End Try
    End Sub
#End Region

#Region " MoveIndex "

    ''' <summary>
    ''' Asks the index server web service, whose URL, server name and login come from the catalog
    ''' settings, to move the account's indexing folders from oldStoragePath to newStoragePath. Both
    ''' callers swallow its exceptions and only record that it failed.
    ''' </summary>
    Private Sub MoveIndex(ByVal accountID As Integer, ByVal newStoragePath As String, ByVal oldStoragePath As String)
        Try
            Dim org As New MELRILIX.Document.Business.Organization.Organization
            Dim indexserver As New MELRILIX.Document.Business.Clients.IndexServerAdmin.IndexServer()
            Dim catalog As MELRILIX.Document.Entity.Organization.CatalogEntity = org.GetCatalogCreationInfo(False)
            indexserver.Url = catalog.WebserviceURL
            ' The web service call runs with the credentials of the current process or
            ' impersonated user.
            indexserver.Credentials = System.Net.CredentialCache.DefaultCredentials
            With catalog
                ' The catalog name is built from the account, for example account 1234 gives
                ' "Document_1234".
                indexserver.MoveIndexingFolders(.Server, "Document_" + accountID.ToString(), newStoragePath, oldStoragePath, .UserID, .Password)
            End With
        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Indexing server catalog move failed.", dex)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Indexing server catalog move failed.", ex)
        End Try
    End Sub
#End Region

#Region " GetGlobalStorageList "

    ''' <summary>
    ''' Chooses the list by version: "ASP" loads all storage areas regardless of account and office,
    ''' and any other version loads the areas for that account and office. It leaves folderAdminBL
    ''' set for UpdateGlobalStorage.
    ''' </summary>
    Private Function GetGlobalStorageList(ByVal accountID As Integer, ByVal officeID As Integer) As GlobalStorageList
        Try
            folderAdminBL = New FolderAdmin()
            Dim globalStorageList As GlobalStorageList
            If verInfo.GetDocumentVersion() = "ASP" Then
                globalStorageList = folderAdminBL.GetStorageArea(False)

            Else
                globalStorageList = folderAdminBL.GetStorageAreaNonAsp(accountID, officeID, True)

            End If

            If Not globalStorageList Is Nothing Then
                If globalStorageList.Count > 0 Then
                    Return globalStorageList
                End If

            End If

        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Get Global storage list failed.", dex)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Get Global storage list failed.", ex)
        End Try
        ' Reached only when the list was Nothing or empty, since errors leave through the catch
        ' blocks.
        Return Nothing
    End Function
#End Region

#Region " UpdateGlobalStorage "

    ''' <summary>
    ''' Books a client's usage against the storage areas and returns the serial number of the area
    ''' behind newStoragePath, or 0 when none matches. Both arguments are parent folders from
    ''' MoveDocumentFile and are reduced to storage area paths with GetStoragePath.
    ''' </summary>
    Private Function UpdateGlobalStorage(ByVal newStoragePath As String, ByVal oldStoragePath As String, ByVal diskSpaceUsed As Double, ByVal accountID As Integer, ByVal officeID As Integer, ByVal userID As String) As Integer
        Dim index As Integer
        Dim globalStorageList As GlobalStorageList
        Dim serialNo As Integer

        ' Set before GetGlobalStorageList, which reads it.
        verInfo = New VersionInfo()

        Try
            globalStorageList = GetGlobalStorageList(accountID, officeID)

            If verInfo.GetDocumentVersion() = "ASP" Then

                If Not globalStorageList Is Nothing AndAlso globalStorageList.Count > 0 Then
                    For index = 0 To globalStorageList.Count - 1
                        ' If old and new reduce to the same area, only this branch runs, so the
                        ' usage is added and not also subtracted.
                        If (globalStorageList(index).StoragePath = GetStoragePath(newStoragePath)) Then
                            ' The read value plus the client's MB figure is multiplied by
                            ' 1024*1024 before it is stored, for example 100 read and 1.5 used
                            ' stores 106,430,464.
                            globalStorageList(index).DiskSizeUsed = (globalStorageList(index).DiskSizeUsed() + diskSpaceUsed) * 1024 * 1024
                            globalStorageList(index).RowState = RowState.Modified
                            serialNo = globalStorageList(index).SerialNo
                        ElseIf (globalStorageList(index).StoragePath = GetStoragePath(oldStoragePath)) Then
                            ' Usage is reduced only when it exceeds the client's figure and is
                            ' otherwise set to 0, for example 40 read and 1.5 used stores
                            ' 40,370,176.
                            If globalStorageList(index).DiskSizeUsed() > diskSpaceUsed Then
                                globalStorageList(index).DiskSizeUsed = (globalStorageList(index).DiskSizeUsed() - diskSpaceUsed) * 1024 * 1024
                            Else
                                globalStorageList(index).DiskSizeUsed = 0.0
                            End If
                            globalStorageList(index).RowState = RowState.Modified
                        End If
                    Next
                    ' Saves the whole list, with RowState Modified on the changed rows, through
                    ' the FolderAdmin that loaded it.
                    folderAdminBL.UpdateStorageArea(globalStorageList, userID)
                End If

                UpdateGlobalStorage = serialNo

            Else ' For Local and Server

                ' Other versions keep no usage figures here and only look up the first matching
                ' area's serial number.
                If Not globalStorageList Is Nothing AndAlso globalStorageList.Count > 0 Then
                    For index = 0 To globalStorageList.Count - 1
                        If (globalStorageList(index).StoragePath = GetStoragePath(newStoragePath)) Then
                            serialNo = globalStorageList(index).SerialNo
                            Exit For
                        End If
                    Next
                End If
                UpdateGlobalStorage = serialNo
            End If

        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Update Global storage failed.", dex)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Update Global storage failed.", ex)
        End Try
    End Function

#End Region

#Region " Get Storage Path "

    ''' <summary>
    ''' Removes the last two path segments, so a client's parent folder or a company root resolves
    ''' to its storage area path.
    ''' </summary>
    Private Function GetStoragePath(ByVal updatestoragePath As String) As String
        Dim newServerPath As String
        Try
            ' For example D:\Data\Docs\1234 gives D:\Data\Docs and then D:\Data; fewer than two
            ' backslashes make Substring throw, which is reported as an ApplicationException.
            Dim serverPathIndex As Integer = updatestoragePath.LastIndexOf("\")
            newServerPath = updatestoragePath.Substring(0, serverPathIndex)
            Dim folderNameIndex As Integer = newServerPath.LastIndexOf("\")
            GetStoragePath = newServerPath.Substring(0, folderNameIndex)
        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Get Storage Path failed.", dex)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Get Storage Path failed.", ex)
        End Try

    End Function
#End Region

#Region " MoveCollaborationDocument "
    ''' <summary>
    ''' Copies the client's collaboration check-in files into the target folder, with the same
    ''' failure handling as MoveDocumentVersionFile except that it does not delete the folder
    ''' itself; MoveDocumentFile deletes it afterwards when this returns False.
    ''' </summary>
    Private Function MoveCollaborationDocument(ByVal clientGUID As String, ByVal newStoragePath As String, ByVal conType As String, ByVal userID As String) As Boolean
        Dim counter As Integer
        Dim newPath As String
        Dim documentGUID As String
        Dim documentVersion As Integer
        Dim isCopied As Boolean = True
        Dim checkedInEntityList As PortalCheckInDocumentEntityList
        Dim portalService As PortalServices
        Dim portalCheckInFilePath As String
        Try
            portalService = New PortalServices
            checkedInEntityList = portalService.GetPublishApprovalDocumentList(clientGUID, userID)

            ' Created again here because a failed version copy in Company mode deletes the folder
            ' and carries on.
            If (Directory.Exists(newStoragePath) = False) Then
                Call Directory.CreateDirectory(newStoragePath)
            End If

            If Not checkedInEntityList Is Nothing Then

                If (checkedInEntityList.Count > 0) Then
                    For counter = 0 To checkedInEntityList.Count - 1
                        ' The source is the check-in path plus file name; the target puts the same
                        ' name straight into the client folder beside the version files, so a name
                        ' a version already used is not copied again.
                        portalCheckInFilePath = System.IO.Path.Combine(checkedInEntityList(counter).PortalCheckInFilePath, checkedInEntityList(counter).PortalCheckInFileName)
                        newPath = System.IO.Path.Combine(newStoragePath, checkedInEntityList(counter).PortalCheckInFileName)
                        documentGUID = checkedInEntityList(counter).DocumentGuid
                        documentVersion = checkedInEntityList(counter).DocumentVersion
                        Try
                            If Not (System.IO.File.Exists(newPath)) Then
                                File.Copy(portalCheckInFilePath, newPath)
                            End If
                        Catch UnauthorizedAccess As UnauthorizedAccessException
                            dmsLog = New DMSLogger(GetType(ManageStorage))
                            dmsLog.LogError(UnauthorizedAccess.Message, UnauthorizedAccess)
                            isNotPermissionDenied = False
                            ' Unlike the version copy, the row records the full source path as the
                            ' name.
                            Me.InsertLogDetails(New Guid(clientGUID), New Guid(documentGUID), Mid(UnauthorizedAccess.Message, 1, 400), documentVersion, portalCheckInFilePath)
                            ContextUtil.SetComplete()
                            Throw New DocumentException("Files move to collaboration area failed.", UnauthorizedAccess)
                        Catch ex As Exception
                            dmsLog = New DMSLogger(GetType(ManageStorage))
                            dmsLog.LogError(ex.Message, ex)
                            ' In Company mode the loop goes on and the method returns False; in
                            ' Client mode it clears the flag, votes commit and throws.
                            isCopied = False
                            Me.InsertLogDetails(New Guid(clientGUID), New Guid(documentGUID), Mid(ex.Message, 1, 400), documentVersion, portalCheckInFilePath)
                            If (conType = "Client") Then
                                isNotPermissionDenied = False
                                ContextUtil.SetComplete()
                                Throw New DocumentException("Files move to collaboration area failed.", ex)
                            End If
                        End Try
                    Next
                End If

            End If
            MoveCollaborationDocument = isCopied

        Catch dex As DocumentException
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(dex.Message, dex)
            Throw New DocumentException("Files move to collaboration area failed.", dex)
        Catch ex As Exception
            dmsLog = New DMSLogger(GetType(ManageStorage))
            dmsLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Files move to collaboration area failed.", ex)
        End Try
    End Function
#End Region
End Class
