Imports System.Text.RegularExpressions

''' <summary>What one statement gave: a result set, a row count, or an error.</summary>
Public Class Result
    Public IsSet As Boolean
    Public Names As New List(Of String)
    Public Types As New List(Of Type)
    Public Scales As New List(Of Integer)
    Public Rows As New List(Of Object())
    Public Affected As Integer = -1
    Public ErrorText As String
    Public ErrorNumber As Integer
End Class

''' <summary>
''' One client's session on MariaDB: runs T-SQL batches statement by statement, with IF ... ELSE,
''' DECLARE / SET / EXEC sp_executesql of a variable, and BULK INSERT done by the stand-in itself.
''' </summary>
Public Class Session
    Implements IDisposable

    Private ReadOnly cn As MySqlConnection
    Private ReadOnly tr As Translator
    Private ReadOnly vars As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal socket As String, ByVal db As String)
        Dim csb As New MySqlConnectionStringBuilder With {
            .Server = socket, .ConnectionProtocol = MySqlConnectionProtocol.UnixSocket, .UserID = "root",
            .Database = db, .AllowUserVariables = True, .TreatTinyAsBoolean = False,
            .DefaultCommandTimeout = 0, .CharacterSet = "utf8mb4", .Pooling = False}
        cn = New MySqlConnection(csb.ConnectionString)
        cn.Open()
        tr = New Translator(db.ToLowerInvariant)
    End Sub

    Public Function Run(ByVal batch As String) As List(Of Result)
        Dim results As New List(Of Result)
        Try
            RunList(Sql.SplitStatements(Sql.BuildTree(Sql.Tokenize(batch))), results)
        Catch ex As MySqlException
            ' Error numbers here are 50000 plus MariaDB's own error number, or 50000 alone for any
            ' other failure, and not the numbers SQL Server reports. The first error also ends the
            ' whole batch, while SQL Server goes on after many errors that end only their
            ' statement.
            results.Add(New Result With {.ErrorText = ex.Message, .ErrorNumber = 50000 + ex.Number})
        Catch ex As Exception
            results.Add(New Result With {.ErrorText = ex.Message, .ErrorNumber = 50000})
        End Try
        Return results
    End Function

    Private Sub RunList(ByVal stmts As List(Of List(Of Node)), ByVal results As List(Of Result))
        Dim i As Integer = 0
        While i < stmts.Count
            Dim s As List(Of Node) = stmts(i)
            If s(0).IsWord("if") Then
                Dim cond As New List(Of Node) From {Node.MakeRaw("select")}
                cond.AddRange(s.Skip(1))
                ' Each branch is only the one statement that follows, while SQL Server also takes
                ' a BEGIN ... END block as a branch.
                Dim hasElse As Boolean = i + 3 < stmts.Count AndAlso stmts(i + 2).Count = 1 AndAlso stmts(i + 2)(0).IsWord("else")
                If Convert.ToInt64(Scalar(tr.Translate(cond))) <> 0 Then
                    RunList(New List(Of List(Of Node)) From {stmts(i + 1)}, results)
                ElseIf hasElse Then
                    RunList(New List(Of List(Of Node)) From {stmts(i + 3)}, results)
                End If
                i += If(hasElse, 4, 2)
                Continue While
            End If
            If s(0).IsWord("declare") Then
                ' A declared variable starts here as an empty string, while SQL Server starts it
                ' as NULL, and its declared type is not kept.
                vars(s(1).Text) = ""
            ElseIf s(0).IsWord("set") AndAlso s(1).Kind = Kind.Var Then
                Dim expr As New List(Of Node) From {Node.MakeRaw("select")}
                expr.AddRange(s.Skip(3))
                vars(s(1).Text) = Convert.ToString(Scalar(tr.Translate(expr)))
            ElseIf s(0).IsWord("exec", "execute") AndAlso s.Count = 3 AndAlso s(1).IsWord("sp_executesql") Then
                RunList(Sql.SplitStatements(Sql.BuildTree(Sql.Tokenize(vars(s(2).Text)))), results)
            ElseIf s(0).IsWord("bulk") Then
                results.Add(New Result With {.Affected = BulkInsert(s)})
            ElseIf s(0).IsWord("create") AndAlso s(1).IsWord("schema") Then
                ' Schemas are not kept: dbo and dcl tables share their database.
            ElseIf s(0).IsWord("use") Then
                cn.ChangeDatabase(s(1).LastPart)
                tr.CurrentDb = s(1).LastPart
            Else
                results.Add(Execute(tr.Translate(s)))
            End If
            i += 1
        End While
    End Sub

    Private Function Scalar(ByVal text As String) As Object
        Using cmd As New MySqlCommand(text, cn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Function Execute(ByVal text As String) As Result
        Dim r As New Result
        Using cmd As New MySqlCommand(text, cn)
            Using rdr As MySqlDataReader = cmd.ExecuteReader()
                If rdr.FieldCount = 0 Then
                    r.Affected = rdr.RecordsAffected
                    Return r
                End If
                r.IsSet = True
                Dim schema = rdr.GetColumnSchema()
                For c As Integer = 0 To rdr.FieldCount - 1
                    ' SQL Server gives no name to a column that is an expression without alias.
                    Dim name As String = rdr.GetName(c)
                    r.Names.Add(If(Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_]*$"), name, ""))
                    r.Types.Add(rdr.GetFieldType(c))
                    r.Scales.Add(If(schema(c).NumericScale, 0))
                Next
                While rdr.Read
                    Dim row(rdr.FieldCount - 1) As Object
                    rdr.GetValues(row)
                    r.Rows.Add(row)
                End While
            End Using
        End Using
        Return r
    End Function

    ' BULK INSERT t FROM 'file' WITH (FIELDTERMINATOR = '~', FIRSTROW = 2, ROWTERMINATOR = ...):
    ' the file is loaded as it is, an empty field as NULL.
    Private Function BulkInsert(ByVal s As List(Of Node)) As Integer
        Dim table As String = tr.Translate(New List(Of Node) From {s(2)})
        Dim file As String = s(4).Text
        ' These defaults are tab and line feed, but SQL Server's default row terminator is
        ' carriage return plus line feed.
        Dim fieldTerm As String = vbTab, rowTerm As String = vbLf, firstRow As Integer = 1
        If s.Count > 6 AndAlso s(6).Kind = Kind.Group Then
            Dim opts As List(Of Node) = s(6).Items
            ' Only FIELDTERMINATOR, ROWTERMINATOR and FIRSTROW are read, and any other BULK INSERT
            ' option is ignored.
            For k As Integer = 0 To opts.Count - 3
                If opts(k + 1).IsOp("=") Then
                    Dim v As Node = opts(k + 2)
                    Select Case opts(k).Text.ToLowerInvariant
                        Case "fieldterminator" : fieldTerm = v.Text
                        Case "rowterminator" : rowTerm = v.Text
                        Case "firstrow" : firstRow = CInt(v.Text)
                    End Select
                End If
            Next
        End If
        Dim parts As String() = table.Replace("`", "").Split("."c)
        Dim db As String = If(parts.Length = 2, parts(0), tr.CurrentDb)
        Dim cols As New List(Of String)
        Using cmd As New MySqlCommand("select column_name from information_schema.columns where table_schema = @db and table_name = @t order by ordinal_position", cn)
            cmd.Parameters.AddWithValue("@db", db)
            cmd.Parameters.AddWithValue("@t", parts(parts.Length - 1))
            Using rdr As MySqlDataReader = cmd.ExecuteReader()
                While rdr.Read : cols.Add(rdr.GetString(0)) : End While
            End Using
        End Using
        Dim q As New StringBuilder
        q.Append("load data infile '" & file.Replace("'", "''") & "' into table " & table & " character set utf8mb4")
        q.Append(" fields terminated by '" & fieldTerm.Replace("'", "''") & "' escaped by ''")
        q.Append(" lines terminated by '" & rowTerm.Replace("'", "''") & "' ignore " & (firstRow - 1) & " lines (")
        q.Append(String.Join(",", cols.Select(Function(c, k) "@c" & k)) & ") set ")
        q.Append(String.Join(",", cols.Select(Function(c, k) "`" & c & "` = nullif(@c" & k & ",'')")))
        Using cmd As New MySqlCommand(q.ToString, cn)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        cn.Dispose()
    End Sub
End Class
