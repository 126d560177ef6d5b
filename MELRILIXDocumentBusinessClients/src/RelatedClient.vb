Imports MELRILIX.Document.Entity.Client
Imports MELRILIX.Document.DAL.ClientDAL
Imports MELRILIX.Document.Logging
Imports System.EnterpriseServices


''' <summary>
''' Business component for Related Client object. This class will handle all necessary business validations and
''' business level transaction handling of Related Client object.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
<Transaction(TransactionOption.Required, Isolation:=TransactionIsolationLevel.ReadCommitted)> _
Public Class RelatedClient
    Inherits ServicedComponent
    Private RelatedClientDL As RelatedClientDALC
    Private DMSLog As DMSLogger

    ''' <summary>
    ''' Add new related client. This method will start a transaction since a related client 
    ''' will open new sqlconnection. If transaction is already started, it will try to add
    ''' related client within existing transaction, otherwise, new transaction will be started.
    ''' </summary>
    ''' <param name="RelatedClientDataList" type ="RelatedClientDataList">
    ''' Business entity for Related Client object.
    ''' </param>
    ''' <param name="UserId">User Identifier</param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal RelatedClientDataList As RelatedClientList, ByVal UserId As String)
        Try
            RelatedClientDL = New RelatedClientDALC()
            ' SetComplete comes only after the data layer call returns, so any exception it
            ' throws reaches a SetAbort instead. The COM+ transaction, which is the caller's
            ' if one exists, is then rolled back.
            RelatedClientDL.AddRelatedClient(RelatedClientDataList, UserId)

            'Commit Transaction
            ContextUtil.SetComplete()
        Catch dex As DocumentException
            'Rollback Transaction
            ContextUtil.SetAbort()
            ' The logger is created only on the failure path, so successful calls never build
            ' one.
            DMSLog = New DMSLogger(GetType(RelatedClient))
            DMSLog.LogError(dex.Message, dex)
            Throw dex
        Catch ex As Exception
            'Rollback Transaction
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(RelatedClient))
            DMSLog.LogError(ex.Message, ex)
            ' Only DocumentException passes through unwrapped, because its catch comes first.
            ' Every other failure is logged and rethrown as ApplicationException, with the
            ' original kept as InnerException.
            Throw New ApplicationException("Relate Client Failed.", ex)
        Finally
            ' This runs on success and failure alike. The field is reset so the next call on
            ' this instance creates its own data layer object. The check covers a failed
            ' RelatedClientDALC constructor, which leaves the field at Nothing.
            If Not IsNothing(RelatedClientDL) Then
                RelatedClientDL.Dispose()
                RelatedClientDL = Nothing
            End If
            ' The logger is only released here, not disposed.
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Update Related client.
    ''' </summary>
    ''' <param name="RelatedClientDataList">Entity object to be udpated</param>
    ''' <param name="UserId">Logged on User Identifier</param>
    ''' <remarks></remarks>
    Public Sub Update(ByVal RelatedClientDataList As RelatedClientList, ByVal UserId As String)
        Try
            RelatedClientDL = New RelatedClientDALC()
            RelatedClientDL.UpdateRelatedClient(RelatedClientDataList, UserId)

            'Commit Transaction
            ContextUtil.SetComplete()
        Catch dex As DocumentException
            'Rollback Transaction
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(RelatedClient))
            DMSLog.LogError(dex.Message, dex)
            Throw dex
        Catch ex As Exception
            'Rollback Transaction
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(RelatedClient))
            DMSLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Related Client Update Failed.", ex)
        Finally
            If Not IsNothing(RelatedClientDL) Then
                RelatedClientDL.Dispose()
                RelatedClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Delete takes the client identifier as a Guid, unlike GetRelatedClientList, which takes a
    ''' string. Voting, logging and wrapping follow Add.
    ''' </summary>
    Public Sub Delete(ByVal ClientGUID As Guid, ByVal UserId As String)
        Try
            RelatedClientDL = New RelatedClientDALC()
            RelatedClientDL.DeleteRelatedClient(ClientGUID, UserId)

            'Commit Transaction
            ContextUtil.SetComplete()
        Catch dex As DocumentException
            'Rollback Transaction
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(RelatedClient))
            DMSLog.LogError(dex.Message, dex)
            Throw dex
        Catch ex As Exception
            'Rollback Transaction
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(RelatedClient))
            DMSLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Related Client Delete Failed.", ex)
        Finally
            If Not IsNothing(RelatedClientDL) Then
                RelatedClientDL.Dispose()
                RelatedClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Get related client list by client identifier
    ''' </summary>
    ''' <param name="ClientGUID">Client Identifier</param>
    ''' <param name="UserId">Active UserId</param>
    ''' <returns>return related client</returns>
    ''' <remarks></remarks>
    Public Function GetRelatedClientList(ByVal ClientGUID As String, ByVal UserId As String) As RelatedClientList
        Try
            RelatedClientDL = New RelatedClientDALC()
            ' Assigning to the function name sets the return value, which is whatever the data
            ' layer gave, including Nothing. This read still votes below, and SetComplete also
            ' marks the object done so COM+ can deactivate it on return.
            GetRelatedClientList = RelatedClientDL.GetRelatedClientList(ClientGUID, UserId)

            'Commit Transaction
            ContextUtil.SetComplete()
        Catch dex As DocumentException
            'Rollback Transaction
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(RelatedClient))
            DMSLog.LogError(dex.Message, dex)
            Throw dex
        Catch ex As Exception
            'Rollback Transaction
            ContextUtil.SetAbort()

            DMSLog = New DMSLogger(GetType(RelatedClient))
            DMSLog.LogError(ex.Message, ex)
            Throw New ApplicationException("Get Related Client Failed.", ex)
        Finally
            If Not IsNothing(RelatedClientDL) Then
                RelatedClientDL.Dispose()
                RelatedClientDL = Nothing
            End If
            If Not IsNothing(DMSLog) Then
                DMSLog = Nothing
            End If
        End Try
    End Function

End Class
