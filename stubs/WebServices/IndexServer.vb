' Stands in for the IndexServer.asmx web service (MELRILIX.Document.WordSearchWS) that
' administers Windows Indexing Service catalogs on other machines: it only logs each call.
Imports System.IO
Imports System.Xml.Linq

Public Class IndexServerService
    Public Shared ReadOnly Ns As XNamespace = "http://tempuri.org/MELRILIX.Document.WordSearchWS/IndexServer"

    ' Each method's parameter names, in the proxy's order.
    Private Shared ReadOnly Methods As New Dictionary(Of String, String()) From {
        {"CreateCatalog", {"MachineName", "CatalogName", "CatalogLocation", "PathToIndex", "UserIDForPathtoIndex", "Password"}},
        {"AddIndexingFolders", {"MachineName", "CatalogName", "PathToIndex", "UserIDForPathtoIndex", "Password"}},
        {"DeleteIndexingFolders", {"MachineName", "CatalogName", "PathToRemove"}},
        {"MoveIndexingFolders", {"MachineName", "CatalogName", "PathToIndex", "PathToRemove", "UserIDForPathtoIndex", "Password"}}}

    Private ReadOnly logFile As String
    Private ReadOnly logLock As New Object()

    Public Sub New(logFile As String)
        Me.logFile = logFile
    End Sub

    ' Appends one line "Method<TAB>Name=value..." to the log and answers an empty
    ' <MethodResponse/>. Tabs and line breaks inside values become spaces to keep one line.
    Public Function Dispatch(call_ As XElement) As XElement
        Dim method As String = call_.Name.LocalName
        If call_.Name.Namespace <> Ns OrElse Not Methods.ContainsKey(method) Then
            Throw New SoapClientException("Unknown IndexServer method: " & call_.Name.ToString())
        End If
        Dim line As New System.Text.StringBuilder(method)
        For Each name As String In Methods(method)
            Dim value As String = If(Arg(call_, name), "")
            line.Append(vbTab).Append(name).Append("=").Append(value.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " "))
        Next
        SyncLock logLock
            Using writer As New StreamWriter(logFile, True)
                writer.WriteLine(line.ToString())
                writer.Flush()
            End Using
        End SyncLock
        Return New XElement(Ns + (method & "Response"))
    End Function
End Class
