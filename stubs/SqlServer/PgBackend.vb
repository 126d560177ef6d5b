' Stand-in for Microsoft SQL Server used for tests and the example: runs a stored procedure
' call as the PostgreSQL function of the same name, lower-cased, with named arguments.
' It knows only the generic catalog (pg_proc), nothing of any application's functions.
Imports Npgsql

Public Class PgResult
    Public IsVoid As Boolean
    Public Names As String()
    Public Types As Type()
    Public Rows As New List(Of Object())
End Class

Public Class PgBackend
    Private ReadOnly dataSource As NpgsqlDataSource

    Public Sub New(connectionString As String)
        dataSource = NpgsqlDataSource.Create(connectionString)
    End Sub

    Private Const CatalogQuery As String =
        "select p.prokind::text, coalesce(p.proargnames, '{}'::text[]), coalesce(p.proargmodes::text[], '{}'::text[]), " &
        "array(select case when ty.typtype = 'p' then '' else format('%I.%I', tn.nspname, ty.typname) end " &
        "from unnest(coalesce(p.proallargtypes, p.proargtypes::oid[])) with ordinality a(t, n) " &
        "join pg_type ty on ty.oid = a.t join pg_namespace tn on tn.oid = ty.typnamespace order by a.n) " &
        "from pg_proc p where p.proname = $1 and pg_function_is_visible(p.oid) order by p.oid"

    Private Shared Function Quote(identifier As String) As String
        Return """" & identifier.Replace("""", """""") & """"
    End Function

    Public Function Execute(procName As String, params As List(Of RpcParam), cancel As Threading.CancellationToken) As PgResult
        ' "dbo.spName" and "[dbo].[spName]" call the function spname.
        Dim fname As String = procName.Replace("[", "").Replace("]", "")
        ' Only the part after the last dot is used, and it is lower-cased, so schema qualifiers
        ' are ignored; SQL Server resolves the name within the schema given.
        fname = fname.Substring(fname.LastIndexOf("."c) + 1).ToLowerInvariant()
        Using conn As NpgsqlConnection = dataSource.OpenConnection()
            ' Find the overload whose argument names cover the parameters sent as input.
            Dim argTypes As Dictionary(Of String, String) = Nothing
            Dim isProcedure As Boolean = False
            Using cmd As New NpgsqlCommand(CatalogQuery, conn)
                cmd.Parameters.Add(New NpgsqlParameter() With {.Value = fname})
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    While argTypes Is Nothing AndAlso r.Read()
                        Dim kind As String = r.GetString(0)
                        Dim names As String() = CType(r.GetValue(1), String())
                        Dim modes As String() = CType(r.GetValue(2), String())
                        Dim types As String() = CType(r.GetValue(3), String())
                        Dim inputs As New Dictionary(Of String, String)
                        For i As Integer = 0 To names.Length - 1
                            Dim m As String = If(modes.Length = 0, "i", modes(i))
                            If names(i) <> "" AndAlso (m = "i" OrElse m = "b" OrElse m = "v" OrElse kind = "p") Then inputs(names(i)) = types(i)
                        Next
                        If params.TrueForAll(Function(p) p.ByRefValue OrElse inputs.ContainsKey(ArgName(p))) Then
                            argTypes = inputs
                            isProcedure = kind = "p"
                        End If
                    End While
                End Using
            End Using

            ' Input values go as parameters $1, $2, ... cast to the argument's declared type
            ' (schema-qualified type name, so bpchar is not cut to character(1)).
            Dim args As New List(Of String)
            Using cmd As New NpgsqlCommand() With {.Connection = conn}
                For Each p As RpcParam In params
                    Dim name As String = ArgName(p)
                    Dim known As Boolean = argTypes IsNot Nothing AndAlso argTypes.ContainsKey(name)
                    ' An output parameter that the function does not declare is left out of the
                    ' call, whereas SQL Server rejects any parameter the procedure does not have.
                    If p.ByRefValue AndAlso Not known Then Continue For
                    cmd.Parameters.Add(New NpgsqlParameter() With {.Value = p.Value})
                    Dim arg As String = Quote(name) & " => $" & cmd.Parameters.Count
                    If known AndAlso argTypes(name) <> "" Then arg &= "::" & argTypes(name)
                    args.Add(arg)
                Next
                cmd.CommandText = If(isProcedure, "call ", "select * from ") & Quote(fname) & "(" & String.Join(", ", args) & ")"

                Dim result As New PgResult()
                Using r As NpgsqlDataReader = cmd.ExecuteReaderAsync(cancel).GetAwaiter().GetResult()
                    If r.FieldCount = 0 OrElse (r.FieldCount = 1 AndAlso r.GetDataTypeName(0) = "void") Then
                        result.IsVoid = True
                        Return result
                    End If
                    ReDim result.Names(r.FieldCount - 1)
                    ReDim result.Types(r.FieldCount - 1)
                    For i As Integer = 0 To r.FieldCount - 1
                        result.Names(i) = r.GetName(i)
                        Dim t As Type = r.GetFieldType(i)
                        result.Types(i) = If(TdsWriter.TdsTypeOf(t) = &HE7, GetType(String), t)
                    Next
                    ' Only this one result set is returned, unlike SQL Server, where a procedure
                    ' may return several.
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        r.GetValues(row)
                        result.Rows.Add(row)
                    End While
                End Using
                Return result
            End Using
        End Using
    End Function

    Private Shared Function ArgName(p As RpcParam) As String
        Return p.Name.TrimStart("@"c).ToLowerInvariant()
    End Function
End Class
