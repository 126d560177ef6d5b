' Business-layer COM+ component that adds, updates, deletes and reads client groups by passing
' each call to a ClientGroupDALC instance and voting on the surrounding transaction. Every public
' method puts a new data-layer object in the shared ClientGroupDL field, calls one data-layer
' method, votes commit with SetComplete, and disposes and clears the field in Finally. On failure
' each method votes abort and logs through a DMSLogger created in the catch. It then rethrows a
' DocumentException as it is, or wraps any other exception in an ApplicationException. Add is the
' only method that calls another public method: it runs the name check before creating its own
' data-layer object.
Imports System.EnterpriseServices
Imports MELRILIX.Document.DAL.ClientDAL
Imports MELRILIX.Document.Entity.Client
Imports MELRILIX.Document.Logging
Imports MELRILIX.Document.Business.Admin

''' <summary>
''' Transaction Required makes COM+ enlist each call in the caller's transaction or start a new one,
''' at ReadCommitted isolation; the SetComplete and SetAbort calls in each method are this
''' component's votes on that transaction.
''' </summary>
<Serializable(), System.EnterpriseServices.Transaction(System.EnterpriseServices.TransactionOption.Required, Isolation:=System.EnterpriseServices.TransactionIsolationLevel.ReadCommitted)> _
Public Class ClientGroup
    Inherits System.EnterpriseServices.ServicedComponent
    'This class manages the Client Groups of DMS 
    Private ClientGroupDL As ClientGroupDALC
    ''' <summary>
    ''' DMSLog is assigned only inside catch blocks, so it stays Nothing on success; ClientGroupDL
    ''' is replaced at the start of each method and cleared at the end, so neither field carries
    ''' state from one call to the next.
    ''' </summary>
    Private DMSLog As DMSLogger

    ''' <summary>
    ''' Add Client Group
    ''' </summary>
    ''' <param name="ClientGroupData">Client Group Data Object.</param>
    ''' <param name="UserId">Logged in User Id.</param>
    ''' <returns>System.String value.</returns>
    Public Function Add(ByVal ClientGroupData As ClientGroupEntity, ByVal UserId As String) As String
        ' The name check creates, disposes and nulls ClientGroupDL itself, so it has to finish
        ' before the data-layer object for the insert is created below; creating that object first
        ' would leave it disposed and set to Nothing by the check's Finally block.
        Try
            'Check Duplicate Name
            Dim groupNameExists As Boolean = ClientGroupNameExists(ClientGroupData.Name, ClientGroupData.ClientGroupGUID, ClientGroupData.AccountID)

            ' A duplicate name is raised as a DocumentException, which the first catch below logs
            ' and rethrows unchanged after voting abort, so no insert is attempted.
            If groupNameExists = True Then
                Throw New DocumentException("Client group name already exists.")
            End If
            
            ClientGroupDL = New ClientGroupDALC
            'Call Data Layer
            Dim ClientGroupGUID As String = ClientGroupDL.Add(ClientGroupData, UserId)
            ' The name check already voted SetComplete, but it ran as a direct call on this same
            ' object, so this vote, or SetAbort in a catch, is the one in force when Add returns.
            ContextUtil.SetComplete()
            ' The returned string is whatever ClientGroupDL.Add produced for the new group, handed
            ' back only after the commit vote.
            Return ClientGroupGUID

        Catch docEx As DocumentException
            ' Any DocumentException, whether the duplicate-name one thrown above or one from the
            ' data layer, reaches the caller with its original type and message.
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(docEx.Message, docEx)
            Throw docEx

        Catch ex As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(ex.Message, ex)
            ' Other failures are wrapped so the caller sees a fixed message, with the original
            ' exception kept as InnerException.
            Throw New ApplicationException("Client Group Add Failed.", ex)

        Finally
            ' The IsNothing test covers a failure before or inside the ClientGroupDALC
            ' constructor, when the field is still Nothing, either by default or because the name
            ' check's Finally cleared it.
            If Not (IsNothing(ClientGroupDL)) Then
                ClientGroupDL.Dispose()
                ClientGroupDL = Nothing
            End If
            If Not (IsNothing(DMSLog)) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Update Client Group
    ''' </summary>
    ''' <param name="ClientGroupData">Client Group Data Object.</param>
    ''' <param name="UserId">Logged in User Id.</param>  
    Public Sub Update(ByVal ClientGroupData As ClientGroupEntity, ByVal UserId As String)
        ' Unlike Add, no ClientGroupNameExists check runs before the update is passed to the data
        ' layer.
        Try
            ClientGroupDL = New ClientGroupDALC
            'Call Data Layer
            ClientGroupDL.Update(ClientGroupData, UserId)
            ContextUtil.SetComplete()

        Catch docEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(docEx.Message, docEx)
            Throw docEx

        Catch ex As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Client Group Update Failed.", ex)

        Finally
            If Not (IsNothing(ClientGroupDL)) Then
                ClientGroupDL.Dispose()
                ClientGroupDL = Nothing
            End If
            If Not (IsNothing(DMSLog)) Then
                DMSLog = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Delete Client Group
    ''' </summary>
    ''' <param name="ClientGroupGUIDString">Client Group GUID.</param>
    ''' <param name="UserId">Logged in User Id.</param>  
    Public Function Delete(ByVal ClientGroupGUIDString As String, ByVal UserId As String) As Boolean
        Try
            ClientGroupDL = New ClientGroupDALC
            'Call Data Layer
            ClientGroupDL.Delete(ClientGroupGUIDString, UserId)
            ContextUtil.SetComplete()
            ' Delete reports failure only by throwing, so callers never receive False from it.
            Return True

        Catch docEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(docEx.Message, docEx)
            Throw docEx

        Catch ex As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Client Group Delete Failed.", ex)

        Finally
            If Not (IsNothing(ClientGroupDL)) Then
                ClientGroupDL.Dispose()
                ClientGroupDL = Nothing
            End If
            If Not (IsNothing(DMSLog)) Then
                DMSLog = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Get Group of Clients.
    ''' </summary>
    ''' <param name="OrganizationCode">DMS Organization code.</param>
    ''' <param name="OfficeId">User selected Office.</param>
    ''' <param name="UserId">User's UserId</param>
    ''' <returns>ClientGroupList</returns>
    Public Function GetClientGroupList(ByVal OrganizationCode As String, ByVal OfficeId As Integer, ByVal UserId As String) As ClientGroupList

        Try
            ClientGroupDL = New ClientGroupDALC

            'Get ClientGroup list.
            ' Assigning to the function name sets the return value. The Finally block still runs
            ' before the method returns.
            GetClientGroupList = ClientGroupDL.GetClientGroupList(OrganizationCode, OfficeId, UserId)
            ' The list is returned exactly as the data layer built it, so an empty result is
            ' passed through without any check.
            ContextUtil.SetComplete()

        Catch docEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(docEx.Message, docEx)
            Throw docEx

        Catch ex As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Get Client Group Failed.", ex)

        Finally
            If Not (IsNothing(ClientGroupDL)) Then
                ClientGroupDL.Dispose()
                ClientGroupDL = Nothing
            End If
            If Not (IsNothing(DMSLog)) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Get  Client Group
    ''' </summary>
    ''' <param name="AccountId">Account Id.</param> 
    ''' <param name="UserId">Logged in User Id.</param>
    ''' <returns>ClientGroupData object.</returns>
    Public Function GetClientGroupList(ByVal AccountId As Integer, ByVal UserId As String) As MELRILIX.Document.Entity.Client.ClientGroupList
        ' This overload selects by account alone, without the organization code or office used by
        ' the first overload.
        Try
            ClientGroupDL = New ClientGroupDALC
            GetClientGroupList = ClientGroupDL.GetClientGroupList(AccountId, UserId)
            ContextUtil.SetComplete()

        Catch docEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(docEx.Message, docEx)
            Throw docEx

        Catch ex As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Get Client Group Failed.", ex)

        Finally
            If Not (IsNothing(ClientGroupDL)) Then
                ClientGroupDL.Dispose()
                ClientGroupDL = Nothing
            End If
            If Not (IsNothing(DMSLog)) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

  
    ''' <summary>
    ''' Get Client Group 
    ''' </summary>
    ''' <param name="AccountId">Account Id.</param>
    ''' <param name="UserID">Logged in User id</param>
    ''' <returns>ClientGroupList object.</returns>
    Public Function GetClientGroupList(ByVal AccountId As Integer, ByVal GroupName As String, ByVal searchtype As SearchTypes, ByVal UserID As String) As ClientGroupList
        ' How GroupName is matched is decided by the searchtype value, which is forwarded
        ' untouched together with the account and user.
        Try
            ClientGroupDL = New ClientGroupDALC

            'Get ClientGroup list.
            GetClientGroupList = ClientGroupDL.GetClientGroupList(AccountId, GroupName, searchtype, UserID)
            ContextUtil.SetComplete()

        Catch docEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(docEx.Message, docEx)
            Throw docEx

        Catch ex As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Get Client Group Failed.", ex)

        Finally
            If Not (IsNothing(ClientGroupDL)) Then
                ClientGroupDL.Dispose()
                ClientGroupDL = Nothing
            End If
            If Not (IsNothing(DMSLog)) Then
                DMSLog = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Get Client GroupInfo
    ''' </summary>
    ''' <param name="ClientGroupGUID">ClientGroup Guid.</param>
    ''' <param name="UserId">Logged in User Id.</param>
    ''' <returns>ClientGroupEntity object.</returns>
    Public Function GetClientGroupInfo(ByVal ClientGroupGUID As String, ByVal AccountId As Integer, ByVal UserID As String) As ClientGroupEntity
        ' A single group is read by its GUID within the given account through
        ' ClientGroupDL.GetClientGroup, and the result is returned without further checks.
        Try
            ClientGroupDL = New ClientGroupDALC

            'Get ClientGroupinfo.
            GetClientGroupInfo = ClientGroupDL.GetClientGroup(ClientGroupGUID, AccountId, UserID)
            ContextUtil.SetComplete()

        Catch docEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(docEx.Message, docEx)
            Throw docEx

        Catch ex As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Get Client GroupInfo Failed.", ex)

        Finally
            If Not (IsNothing(ClientGroupDL)) Then
                ClientGroupDL.Dispose()
                ClientGroupDL = Nothing
            End If
            If Not (IsNothing(DMSLog)) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Check if ClientGroup name already exists in the database.
    ''' </summary>
    ''' <returns>boolean</returns>
    Public Function ClientGroupNameExists(ByVal Groupname As String, ByVal GroupGUID As String, ByVal accountID As Integer) As Boolean
        ' Add also calls this method before its insert; because this method disposes and nulls
        ' ClientGroupDL in Finally, it must not run while another method of this object still
        ' needs that field.
        Try
            Dim isclientGroupNameExist As Boolean = True
            ClientGroupDL = New ClientGroupDALC
            'Call Data Layer
            isclientGroupNameExist = ClientGroupDL.ClientGroupNameExists(Groupname, GroupGUID, accountID)

            ' When this runs inside Add, Add's later SetComplete or SetAbort replaces this vote.
            ContextUtil.SetComplete()
            Return isclientGroupNameExist
        Catch docEx As DocumentException
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(docEx.Message, docEx)
            ' A DocumentException from the check is logged here and, when the call came from Add,
            ' logged a second time by Add's catch before it reaches the caller.
            Throw docEx
        Catch ex As Exception
            ContextUtil.SetAbort()
            DMSLog = New DMSLogger(GetType(ClientGroup))
            DMSLog.LogError(ex.Message, ex)
            ' Any other failure becomes an ApplicationException here; inside Add, Add's general
            ' catch catches that exception and wraps it again as "Client Group Add Failed.", so
            ' the original error sits two InnerException levels down.
            Throw New ApplicationException("Client Group Name Check Failed.", ex)
        Finally
            If Not (IsNothing(ClientGroupDL)) Then
                ClientGroupDL.Dispose()
                ClientGroupDL = Nothing
            End If

            If Not (IsNothing(DMSLog)) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

End Class
