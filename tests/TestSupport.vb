Imports System.Configuration
Imports System.Data.SqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests need beside the components: rows that no public job creates (put in with
''' psql variables, never by concatenation), temporary folders, the index server stand-in's log
''' and the deployed-version setting.
''' </summary>
Public Module TestSupport

    Public ReadOnly Property DatabaseName As String
        Get
            Return New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("MELRILIXDocument").ConnectionString).InitialCatalog
        End Get
    End Property

    Public ReadOnly Property RepoRoot As String
        Get
            Dim folder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            While Not File.Exists(Path.Combine(folder.FullName, "MELRILIXDocument.sln"))
                folder = folder.Parent
            End While
            Return folder.FullName
        End Get
    End Property

    ''' <summary>The lines the index server stand-in has written so far.</summary>
    Public Function IndexServerCalls() As String()
        Dim log As String = Path.Combine(RepoRoot, "stubs", "run", DatabaseName, "indexserver.log")
        Return If(File.Exists(log), File.ReadAllLines(log), New String() {})
    End Function

    ''' <summary>A new empty folder, absolute, as the components get it: parts joined with "\".</summary>
    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "melrilix-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Runs SQL through psql; each pair of values is a psql variable (name, value), referenced
    ''' as :'name' in the SQL. Returns psql's unaligned output.
    ''' </summary>
    Public Function RunSql(ByVal sql As String, ParamArray variables() As Object) As String
        Dim start As New ProcessStartInfo("psql", "-qAt -v ON_ERROR_STOP=1 -h 127.0.0.1 -U melrilix -d " & DatabaseName)
        For i As Integer = 0 To variables.Length - 1 Step 2
            start.Arguments &= " -v " & CStr(variables(i)) & "=""" & CStr(variables(i + 1)).Replace("""", "\""") & """"
        Next
        start.EnvironmentVariables("PGPASSWORD") = "melrilix"
        start.UseShellExecute = False
        start.RedirectStandardInput = True
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        Using psql As Process = Process.Start(start)
            psql.StandardInput.Write(sql)
            psql.StandardInput.Close()
            Dim output As String = psql.StandardOutput.ReadToEnd()
            Dim errors As String = psql.StandardError.ReadToEnd()
            psql.WaitForExit()
            If psql.ExitCode <> 0 Then
                Throw New InvalidOperationException(errors)
            End If
            Return output.Trim()
        End Using
    End Function

    ''' <summary>Sets the deployed version that VersionInfo reads from the calling program's config.</summary>
    Public Sub SetDocumentVersion(ByVal version As String)
        Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        config.AppSettings.Settings("DocumentVersion").Value = version
        config.Save(ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("appSettings")
        ReloadConfig()
    End Sub

    ''' <summary>
    ''' Has the components read the calling program's config afresh, under Mono: its RefreshSection
    ''' does nothing, and its System.Web, started by the first SOAP proxy (the index server's), puts
    ''' the web.config hierarchy in place of the program's config for good (mono/mono#20205), so the
    ''' connection string, settings and mail settings vanish. System.Web is started here first, as
    ''' it makes that switch only once; then a new reader of the program's config is put in place.
    ''' </summary>
    Public Sub ReloadConfig()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        Type.GetType("System.Web.Configuration.WebConfigurationManager, System.Web, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a") _
            .GetMethod("Init", flags).Invoke(Nothing, Nothing)
        Dim programConfig As Object = Activator.CreateInstance(GetType(ConfigurationManager).Assembly.GetType("System.Configuration.ClientConfigurationSystem"), True)
        GetType(ConfigurationManager).GetMethod("ChangeConfigurationSystem", flags).Invoke(Nothing, {programConfig})
    End Sub

End Module
