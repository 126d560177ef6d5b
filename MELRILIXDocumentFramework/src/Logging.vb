Namespace Logging

    ''' <summary>Writes the components' errors through System.Diagnostics.Trace.</summary>
    Public Class DMSLogger
        Private ReadOnly source As Type

        Public Sub New(ByVal type As Type)
            source = type
        End Sub

        Public Sub LogError(ByVal message As String, ByVal ex As Exception)
            Trace.TraceError("{0}: {1}{2}{3}", source.FullName, message, Environment.NewLine, ex)
        End Sub
    End Class

    ''' <summary>A failure the components report to their caller with its message as it is.</summary>
    <Serializable()>
    Public Class DocumentException
        Inherits ApplicationException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

End Namespace
