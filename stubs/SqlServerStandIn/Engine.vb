' Part of the SQL Server stand-in (see Program.vb): runs batches, RPC calls and stored procedures in SQLite.
Imports System.Data
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

' A parameter of an RPC request, or an argument of an EXEC or a procedure call.
Public Class Arg
    Public Name As String
    Public Type As SqlType
    Public Value As Object
    Public IsOutput As Boolean
    Public IsDefault As Boolean
End Class

' The variables of a batch or procedure call; table-valued parameters map to temp tables.
Public Class Scope
    Public ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Types As New Dictionary(Of String, SqlType)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Tables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub Assign(name As String, v As Object)
        Dim t As SqlType = Nothing
        If TypeOf v Is DBNull Then v = Nothing
        If Types.TryGetValue(name, t) AndAlso t IsNot Nothing Then v = t.Coerce(v)
        Values(name) = v
    End Sub
End Class

' Runs T-SQL batches, RPC requests and stored procedures against one SQLite database file.
Public Class Engine
    Implements IDisposable

    Private Const DoneToken = &HFD, DoneProc = &HFE, DoneInProc = &HFF
    Private Const DoneMore = 1, DoneError = 2, DoneCount = &H10
    Private ReadOnly conn As SqliteConnection
    Private tvpCount As Integer

    Private Shared ReadOnly ProcRx As New Regex(
        "^\s*(?:CREATE\s+(?:OR\s+ALTER\s+)?|ALTER\s+)PROC(?:EDURE)?\s+((?:\[[^\]]+\]|[\w.])+)(.*?)\bAS\b(.*)$",
        RegexOptions.Singleline Or RegexOptions.IgnoreCase)
    Private Shared ReadOnly ParamRx As New Regex(
        "^\s*(@\w+)\s+(?:AS\s+)?(.*?)(?:\s*=\s*(.*?))?((?:\s+(?:OUTPUT|OUT|READONLY))*)\s*$",
        RegexOptions.Singleline Or RegexOptions.IgnoreCase)
    Private Shared ReadOnly IdentityRx As New Regex(
        "(\[[^\]]+\]|""[^""]+""|\w+)\s+\[?(int|bigint|smallint|tinyint)\]?\s+IDENTITY\s*(?:\(\s*\d+\s*,\s*\d+\s*\))?",
        RegexOptions.IgnoreCase)

    Public Sub New(file As String)
        conn = New SqliteConnection("Data Source=" & file & ";Pooling=False")
        conn.Open()
        NonQuery("CREATE TABLE IF NOT EXISTS __procs (name TEXT PRIMARY KEY, params TEXT, body TEXT)")
        NonQuery("CREATE TABLE IF NOT EXISTS __types (name TEXT PRIMARY KEY, columns TEXT)")
        NonQuery("CREATE TABLE IF NOT EXISTS __identity (tbl TEXT COLLATE NOCASE, col TEXT COLLATE NOCASE, type TEXT, PRIMARY KEY (tbl, col))")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        conn.Dispose()
    End Sub

    Public Sub ExecuteBatch(sql As String, w As TokenWriter)
        Try
            RunBatch(sql, New Scope, w, DoneToken)
        Catch ex As Exception
            ' Any failure ends the whole batch and is reported as error 50000, while SQL Server
            ' gives each kind of error its own number and goes on with the batch after many
            ' statement-level errors.
            w.Message(True, 50000, ex.Message, "")
            w.Done(DoneToken, DoneError, 0)
        End Try
        w.Finish()
    End Sub

    Public Sub ExecuteRpc(name As String, params As List(Of Arg), w As TokenWriter)
        Try
            If PlainName(name) = "sp_executesql" Then
                Dim scope As New Scope
                Try
                    ' The second sp_executesql parameter, the parameter definition list, is
                    ' skipped, so each variable takes the type sent with its RPC parameter,
                    ' whereas SQL Server declares it with the type named in that list.
                    For Each p In params.Skip(2)
                        If p.Type.Kind = TypeKind.Table Then
                            scope.Tables(p.Name) = MakeTvpTable(PlainName(p.Type.TypeName), p.Value)
                        Else
                            scope.Types(p.Name) = p.Type
                            scope.Assign(p.Name, p.Value)
                        End If
                    Next
                    RunBatch(CStr(params(0).Value), scope, w, DoneInProc)
                Finally
                    DropTvpTables(scope)
                End Try
                For Each p In params
                    If p.IsOutput Then p.Value = scope.Values(p.Name)
                Next
            Else
                CallProcedure(name, params, w)
            End If
            ' The return status is always 0, where SQL Server sends the value of the procedure's
            ' RETURN statement.
            w.ReturnStatus(0)
            For i = 0 To params.Count - 1
                Dim p = params(i)
                If p.IsOutput Then w.ReturnValue(i, p.Name, p.Type, p.Type.Coerce(p.Value))
            Next
            w.Done(DoneProc, 0, 0)
        Catch ex As Exception
            w.Message(True, 50000, ex.Message, name)
            w.Done(DoneProc, DoneError, 0)
        End Try
    End Sub

    ' Runs a batch: CREATE PROCEDURE takes the whole batch, as in SQL Server; anything else is
    ' split into statements on semicolons.
    Public Sub RunBatch(sql As String, scope As Scope, w As TokenWriter, done As Integer)
        Dim m As New Masked(sql)
        Dim proc = ProcRx.Match(m.Text)
        If proc.Success Then
            Dim body = proc.Groups(3).Value
            Dim block = Regex.Match(body, "^\s*BEGIN\b(.*)\bEND\s*;?\s*$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            If block.Success Then body = block.Groups(1).Value
            ' INSERT OR REPLACE lets CREATE PROCEDURE overwrite an existing procedure of the same
            ' name, which SQL Server refuses unless the statement is ALTER or CREATE OR ALTER.
            NonQuery("INSERT OR REPLACE INTO __procs VALUES ($1, $2, $3)", PlainName(proc.Groups(1).Value),
                     m.Unmask(proc.Groups(2).Value).Trim(), m.Unmask(body).Trim())
            w.Done(done, DoneMore, 0)
            Return
        End If
        ' Statements written one after another without semicolons reach SQLite as one text, while
        ' SQL Server needs no separator between them.
        For Each s In SplitTop(m.Text, ";"c)
            If s.Trim() <> "" Then RunStatement(Translate(s.Trim()), m, scope, w, done)
        Next
    End Sub

    Private Sub RunStatement(s As String, m As Masked, scope As Scope, w As TokenWriter, done As Integer)
        Dim word = FirstWord(s)
        Select Case word
            Case "DECLARE"
                For Each part In SplitTop(s.Substring(7), ","c)
                    Dim d = Regex.Match(part, "^\s*(@\w+)\s+(?:AS\s+)?(.*?)(?:\s*=\s*(.*))?\s*$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                    scope.Types(d.Groups(1).Value) = SqlType.Parse(d.Groups(2).Value)
                    scope.Assign(d.Groups(1).Value, If(d.Groups(3).Success, Eval(d.Groups(3).Value, m, scope), Nothing))
                Next
            Case "SET"
                ' SET NOCOUNT ON and other options are ignored.
                Dim a = Regex.Match(s, "^SET\s+(@\w+)\s*=\s*(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                If a.Success Then scope.Assign(a.Groups(1).Value, Eval(a.Groups(2).Value, m, scope))
            Case "EXEC", "EXECUTE"
                Exec(s, m, scope, w)
            Case Else
                If word = "SELECT" AndAlso Regex.IsMatch(s, "^SELECT\s+@\w+\s*=[^=]", RegexOptions.IgnoreCase) Then
                    SelectAssign(s, m, scope)
                    Return
                End If
                Dim identities As New List(Of String())
                If word = "CREATE" Then
                    Dim type = Regex.Match(s, "^CREATE\s+TYPE\s+(\S+)\s+AS\s+TABLE\s*\((.*)\)\s*$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                    If type.Success Then
                        ' An existing table type of the same name is replaced, where SQL Server
                        ' refuses CREATE TYPE on a name already in use.
                        NonQuery("INSERT OR REPLACE INTO __types VALUES ($1, $2)", PlainName(type.Groups(1).Value), m.Unmask(type.Groups(2).Value))
                        w.Done(done, DoneMore, 0)
                        Return
                    End If
                    s = CreateTable(s, identities)
                End If
                Run(s, m, scope, w, done, word)
                For Each id In identities
                    NonQuery("INSERT OR REPLACE INTO __identity VALUES ($1, $2, $3)", id(0), id(1), id(2))
                Next
        End Select
    End Sub

    ' INT/BIGINT IDENTITY columns become INTEGER (so that SQLite numbers them as the rowid);
    ' their declared type is kept in __identity.
    Private Function CreateTable(s As String, identities As List(Of String())) As String
        Dim table = Regex.Match(s, "^CREATE\s+TABLE\s+((?:\[[^\]]+\]|[\w.""])+)", RegexOptions.IgnoreCase)
        If Not table.Success Then Return s
        ' The seed and increment of IDENTITY(seed, increment) are dropped, unlike SQL Server,
        ' which starts numbering at the seed and steps by the increment.
        s = IdentityRx.Replace(s, Function(x)
                                      identities.Add({PlainName(table.Groups(1).Value), PlainName(x.Groups(1).Value), x.Groups(2).Value.ToLowerInvariant()})
                                      Return x.Groups(1).Value & " INTEGER"
                                  End Function)
        s = Regex.Replace(s, "\s+(NON)?CLUSTERED\b", "", RegexOptions.IgnoreCase)
        Return Regex.Replace(s, "\bINTEGER((?:\s+NOT\s+NULL)?\s+PRIMARY\s+KEY)\b(?!\s+AUTOINCREMENT)", "INTEGER$1 AUTOINCREMENT", RegexOptions.IgnoreCase)
    End Function

    ' Runs one statement; rows it returns go to the client as a result set.
    Private Sub Run(s As String, m As Masked, scope As Scope, w As TokenWriter, done As Integer, word As String)
        Using cmd = Prepare(s, m, scope), rd = cmd.ExecuteReader()
            If rd.FieldCount = 0 Then
                If word = "INSERT" OrElse word = "UPDATE" OrElse word = "DELETE" Then
                    ' The row count is sent even after SET NOCOUNT ON, which in SQL Server clears
                    ' the count flag of these tokens.
                    w.Done(done, DoneMore Or DoneCount, rd.RecordsAffected)
                Else
                    w.Done(done, DoneMore, 0)
                End If
                Return
            End If
            Dim schema = rd.GetSchemaTable()
            Dim rows As New List(Of Object())
            While rd.Read()
                Dim values(rd.FieldCount - 1) As Object
                rd.GetValues(values)
                rows.Add(values)
            End While
            Dim names As New List(Of String), types As New List(Of SqlType)
            For i = 0 To rd.FieldCount - 1
                names.Add(rd.GetName(i))
                types.Add(ColumnType(schema.Rows(i), rows, i))
            Next
            w.ColMetadata(names, types)
            For Each row In rows
                w.Row(types, row)
            Next
            w.Done(done, DoneMore Or DoneCount, rows.Count)
        End Using
    End Sub

    ' The declared type of a table column, else the type of the values.
    Private Function ColumnType(info As DataRow, rows As List(Of Object()), i As Integer) As SqlType
        Dim t As SqlType = Nothing
        Dim table = TryCast(info("BaseTableName"), String), column = TryCast(info("BaseColumnName"), String)
        If table IsNot Nothing AndAlso column IsNot Nothing Then
            Dim decl = Scalar("SELECT type FROM __identity WHERE tbl = $1 AND col = $2", table, column)
            If decl Is Nothing Then decl = Scalar("SELECT type FROM pragma_table_info($1) WHERE name = $2 COLLATE NOCASE", table, column)
            t = SqlType.Parse(decl)
        End If
        If t Is Nothing Then t = SqlType.Infer(rows.Select(Function(r) r(i)))
        ' SQLite stores strings longer than a column's declared length, which SQL Server would
        ' refuse on insert, so such a column is announced with unlimited size to carry them.
        If t.Kind = TypeKind.Text AndAlso t.Size > 0 AndAlso rows.Any(Function(r) TypeOf r(i) Is String AndAlso CStr(r(i)).Length > t.Size) Then
            t.Size = -1
        End If
        Return t
    End Function

    ' SELECT @a = e1, @b = e2 [FROM ...]: the first row assigns; no row leaves the variables as they are.
    Private Sub SelectAssign(s As String, m As Masked, scope As Scope)
        Dim from = FindTop(s, "\bFROM\b")
        Dim list = If(from < 0, s.Substring(6), s.Substring(6, from - 6))
        Dim names As New List(Of String), exprs As New List(Of String)
        For Each item In SplitTop(list, ","c)
            Dim a = Regex.Match(item, "^\s*(@\w+)\s*=\s*(.*)$", RegexOptions.Singleline)
            names.Add(a.Groups(1).Value)
            exprs.Add(a.Groups(2).Value)
        Next
        Using cmd = Prepare("SELECT " & String.Join(", ", exprs) & " " & If(from < 0, "", s.Substring(from)), m, scope), rd = cmd.ExecuteReader()
            ' SQL Server assigns once per row, so with several rows its variables end with the
            ' last row's values, not the first row's as here.
            If rd.Read() Then
                For i = 0 To names.Count - 1
                    scope.Assign(names(i), rd.GetValue(i))
                Next
            End If
        End Using
    End Sub

    ' EXEC [@status =] proc [[@param =] value [OUTPUT]], ...
    Private Sub Exec(s As String, m As Masked, scope As Scope, w As TokenWriter)
        Dim x = Regex.Match(s, "^EXEC(?:UTE)?\s+(?:(@\w+)\s*=\s*)?((?:\[[^\]]+\]|[\w.])+)\s*(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        If Not x.Success Then Throw New Exception("Incorrect syntax near 'EXEC'.")
        Dim args As New List(Of Arg), targets As New List(Of String)
        For Each part In SplitTop(x.Groups(3).Value, ","c)
            If part.Trim() = "" Then Continue For
            Dim a = Regex.Match(part, "^\s*(?:(@\w+)\s*=\s*)?(.*?)(\s+OUT(?:PUT)?)?\s*$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim arg As New Arg With {.Name = If(a.Groups(1).Success, a.Groups(1).Value, Nothing), .IsOutput = a.Groups(3).Success}
            Dim expr = a.Groups(2).Value.Trim()
            If expr.Equals("DEFAULT", StringComparison.OrdinalIgnoreCase) Then
                arg.IsDefault = True
            Else
                arg.Value = Eval(expr, m, scope)
            End If
            args.Add(arg)
            targets.Add(If(arg.IsOutput, expr, Nothing))
        Next
        CallProcedure(x.Groups(2).Value, args, w)
        For i = 0 To args.Count - 1
            If targets(i) IsNot Nothing Then scope.Assign(targets(i), args(i).Value)
        Next
        ' The status variable always gets 0, not the procedure's RETURN value as in SQL Server.
        If x.Groups(1).Success Then scope.Assign(x.Groups(1).Value, 0L)
    End Sub

    ' Runs a stored procedure; output arguments get the final values of their parameters.
    Public Sub CallProcedure(name As String, args As List(Of Arg), w As TokenWriter)
        Dim paramText As String, body As String
        Using cmd = Command("SELECT params, body FROM __procs WHERE name = $1", PlainName(name)), rd = cmd.ExecuteReader()
            If Not rd.Read() Then Throw New Exception("Could not find stored procedure '" & name & "'.")
            paramText = rd.GetString(0)
            body = rd.GetString(1)
        End Using
        Dim pm As New Masked(paramText)
        Dim list = pm.Text.Trim()
        If list.StartsWith("(") AndAlso list.EndsWith(")") Then list = list.Substring(1, list.Length - 2)
        Dim scope As New Scope
        Dim bound(args.Count - 1) As String
        Try
            Dim position = 0
            For Each part In SplitTop(list, ","c)
                Dim d = ParamRx.Match(part)
                If Not d.Success Then Continue For
                Dim pname = d.Groups(1).Value, flags = d.Groups(4).Value.ToUpperInvariant()
                Dim index = args.FindIndex(Function(a) pname.Equals(a.Name, StringComparison.OrdinalIgnoreCase))
                If index < 0 AndAlso position < args.Count AndAlso args(position).Name Is Nothing Then index = position
                position += 1
                Dim arg = If(index < 0, Nothing, args(index))
                If index >= 0 Then bound(index) = pname
                Dim type = SqlType.Parse(d.Groups(2).Value)
                If type Is Nothing OrElse flags.Contains("READONLY") Then
                    scope.Tables(pname) = MakeTvpTable(PlainName(d.Groups(2).Value), If(arg?.Value, New List(Of Object())))
                    Continue For
                End If
                scope.Types(pname) = type
                If arg IsNot Nothing AndAlso Not arg.IsDefault Then
                    scope.Assign(pname, arg.Value)
                ElseIf d.Groups(3).Success Then
                    scope.Assign(pname, Eval(d.Groups(3).Value, pm, New Scope))
                ElseIf arg IsNot Nothing AndAlso arg.IsOutput Then
                    scope.Assign(pname, Nothing)
                Else
                    Throw New Exception("Procedure or function '" & name & "' expects parameter '" & pname & "', which was not supplied.")
                End If
            Next
            RunBatch(body, scope, w, DoneInProc)
        Finally
            DropTvpTables(scope)
        End Try
        For i = 0 To args.Count - 1
            If args(i).IsOutput AndAlso bound(i) IsNot Nothing Then args(i).Value = scope.Values(bound(i))
        Next
    End Sub

    ' Copies the rows of a table-valued parameter into a temp table shaped by CREATE TYPE ... AS TABLE.
    Private Function MakeTvpTable(typeName As String, rows As List(Of Object())) As String
        Dim columns = Scalar("SELECT columns FROM __types WHERE name = $1", typeName)
        If columns Is Nothing Then Throw New Exception("Cannot find the table type '" & typeName & "'.")
        tvpCount += 1
        Dim table = "tvp_" & tvpCount
        NonQuery("CREATE TEMP TABLE " & table & " (" & columns & ")")
        For Each row In rows
            NonQuery("INSERT INTO temp." & table & " VALUES (" & String.Join(", ", row.Select(Function(v, i) "$" & (i + 1))) & ")", row)
        Next
        Return table
    End Function

    Private Sub DropTvpTables(scope As Scope)
        For Each table In scope.Tables.Values
            NonQuery("DROP TABLE IF EXISTS temp." & table)
        Next
    End Sub

    ' The value of SELECT expr, or of the variable itself.
    Private Function Eval(expr As String, m As Masked, scope As Scope) As Object
        expr = expr.Trim()
        If Regex.IsMatch(expr, "^@\w+$") AndAlso scope.Values.ContainsKey(expr) Then Return scope.Values(expr)
        Using cmd = Prepare("SELECT " & expr, m, scope)
            Dim v = cmd.ExecuteScalar()
            Return If(TypeOf v Is DBNull, Nothing, v)
        End Using
    End Function

    ' A command for a masked statement, with table-valued parameters renamed to their temp
    ' tables and the variables it uses bound by name.
    Private Function Prepare(s As String, m As Masked, scope As Scope) As SqliteCommand
        For Each kv In scope.Tables
            s = Regex.Replace(s, "(?<![@\w])" & Regex.Escape(kv.Key) & "\b", kv.Value, RegexOptions.IgnoreCase)
        Next
        Dim cmd = conn.CreateCommand()
        cmd.CommandText = m.Unmask(s)
        For Each name In Regex.Matches(s, "(?<![@\w])@\w+").Cast(Of Match)().Select(Function(x) x.Value).Distinct()
            If Not scope.Values.ContainsKey(name) Then
                cmd.Dispose()
                Throw New Exception("Must declare the scalar variable """ & name & """.")
            End If
            cmd.Parameters.AddWithValue(name, ToSqlite(scope.Values(name)))
        Next
        Return cmd
    End Function

    Private Shared Function ToSqlite(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Decimal Then
            ' A decimal with scale 0 binds as an integer, any other as a real (so that division is not integer division).
            Dim d = CDec(v)
            ' Decimals with a fraction become doubles, so arithmetic on them rounds in binary,
            ' unlike SQL Server's exact decimal arithmetic.
            If (Decimal.GetBits(d)(3) And &HFF0000) = 0 AndAlso Math.Abs(d) < 9000000000000000000D Then Return CLng(d)
            Return CDbl(d)
        End If
        Return v
    End Function

    ' Commands for the stand-in's own SQL, with values bound to $1, $2, ...
    Private Function Command(sql As String, ParamArray values() As Object) As SqliteCommand
        Dim cmd = conn.CreateCommand()
        cmd.CommandText = sql
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("$" & (i + 1), ToSqlite(values(i)))
        Next
        Return cmd
    End Function

    Private Sub NonQuery(sql As String, ParamArray values() As Object)
        Using cmd = Command(sql, values)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Scalar(sql As String, ParamArray values() As Object) As String
        Using cmd = Command(sql, values)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse TypeOf v Is DBNull, Nothing, CStr(v))
        End Using
    End Function
End Class
