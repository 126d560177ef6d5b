Namespace Document.Business.Configuration

    Public Class VersionInfo

        ''' <summary>
        ''' The deployed version, "ASP", "Local" or "Server": the calling program's appSettings
        ''' entry DocumentVersion, read at each call.
        ''' </summary>
        Public Function GetDocumentVersion() As String
            Return System.Configuration.ConfigurationManager.AppSettings("DocumentVersion")
        End Function

    End Class

End Namespace
