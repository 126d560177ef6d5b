' Stand-in for COM+ (System.EnterpriseServices), whose ContextUtil throws NotImplementedException
' under Mono. It holds only what the components use. SetComplete and SetAbort record the vote;
' there is no distributed transaction.
Namespace System.EnterpriseServices

    Public Enum TransactionOption
        Disabled
        NotSupported
        Supported
        Required
        RequiresNew
    End Enum

    Public Enum TransactionIsolationLevel
        Any
        ReadUncommitted
        ReadCommitted
        RepeatableRead
        Serializable
    End Enum

    Public Enum TransactionVote
        Commit
        Abort
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class TransactionAttribute
        Inherits Attribute

        Public Sub New(ByVal val As TransactionOption)
            Value = val
        End Sub

        Public ReadOnly Property Value As TransactionOption
        Public Property Isolation As TransactionIsolationLevel = TransactionIsolationLevel.Serializable
    End Class

    Public MustInherit Class ServicedComponent
    End Class

    Public NotInheritable Class ContextUtil

        <ThreadStatic> Private Shared vote As TransactionVote

        ''' <summary>The vote the last SetComplete or SetAbort on this thread cast.</summary>
        Public Shared ReadOnly Property MyTransactionVote As TransactionVote
            Get
                Return vote
            End Get
        End Property

        Public Shared Sub SetComplete()
            vote = TransactionVote.Commit
        End Sub

        Public Shared Sub SetAbort()
            vote = TransactionVote.Abort
        End Sub
    End Class

End Namespace
