Imports System.Text.RegularExpressions

''' <summary>
''' Rewrites one T-SQL statement of the program into MariaDB's dialect, keeping SQL Server's
''' meaning where the two differ: names, catalog views, string +, TOP, UPDATE ... FROM, date
''' literals, datediff, len, cast and convert.
''' </summary>
Public Class Translator
    ' The database of the connection, lower case.
    Public CurrentDb As String

    Private Shared ReadOnly schemas As String() = {"dbo", "dcl", ""}
    Private Shared ReadOnly typeNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "varchar", "nvarchar", "char", "nchar", "int", "bigint", "smallint", "tinyint", "money", "float",
        "real", "datetime", "date", "decimal", "numeric", "bit", "text"}
    Private Shared ReadOnly stringFuncs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "rtrim", "ltrim", "left", "right", "substring", "replace", "space", "upper", "lower", "concat"}

    Public Sub New(ByVal db As String)
        CurrentDb = db
    End Sub

    Public Function Translate(ByVal stmt As List(Of Node)) As String
        Dim items As New List(Of Node)(stmt)
        Dim ddl As Boolean = items(0).IsWord("create", "alter")
        If items(0).IsWord("update") Then items = UpdateFrom(items)
        If items.Count > 4 AndAlso items(0).IsWord("alter") Then
            For i As Integer = 2 To items.Count - 2
                If items(i).IsWord("alter") AndAlso items(i + 1).IsWord("column") Then items(i) = Node.MakeRaw("modify")
            Next
        End If
        If ddl Then
            For i As Integer = items.Count - 2 To 1 Step -1
                If items(i).IsWord("on") AndAlso items(i + 1).LastPart = "primary" Then items.RemoveRange(i, 2)
            Next
        End If
        Return Sql.Emit(TranslateList(items, ddl))
    End Function

    ' UPDATE t SET ... FROM t a JOIN ... WHERE ...  becomes  UPDATE t a JOIN ... SET a.... WHERE ...
    Private Function UpdateFrom(ByVal items As List(Of Node)) As List(Of Node)
        Dim iSet As Integer = items.FindIndex(Function(n) n.IsWord("set"))
        Dim iFrom As Integer = If(iSet < 0, -1, items.FindIndex(iSet, Function(n) n.IsWord("from")))
        If iFrom < 0 Then Return items
        Dim iWhere As Integer = items.FindIndex(iFrom, Function(n) n.IsWord("where"))
        If iWhere < 0 Then iWhere = items.Count
        Dim target As String = items(1).LastPart
        Dim fromItems As List(Of Node) = items.GetRange(iFrom + 1, iWhere - iFrom - 1)
        Dim tAlias As String = target
        For i As Integer = 0 To fromItems.Count - 1
            If fromItems(i).IsIdent AndAlso fromItems(i).LastPart = target Then
                Dim j As Integer = i + 1
                If j < fromItems.Count AndAlso fromItems(j).IsWord("as") Then j += 1
                If j < fromItems.Count AndAlso fromItems(j).IsIdent Then tAlias = fromItems(j).LastPart
                Exit For
            End If
        Next
        Dim res As New List(Of Node) From {items(0)}
        res.AddRange(fromItems)
        res.Add(items(iSet))
        Dim atStart As Boolean = True
        For i As Integer = iSet + 1 To iFrom - 1
            Dim n As Node = items(i)
            If atStart AndAlso n.IsIdent AndAlso (n.Kind = Kind.Word OrElse n.Parts.Count = 1) Then
                n = New Node(Kind.Name, "") With {.Parts = New List(Of String) From {tAlias, If(n.Kind = Kind.Word, n.Text, n.Parts(0))}}
            End If
            atStart = n.IsOp(",")
            res.Add(n)
        Next
        res.AddRange(items.GetRange(iWhere, items.Count - iWhere))
        Return res
    End Function

    Private Function TranslateList(ByVal items As List(Of Node), ByVal ddl As Boolean) As List(Of Node)
        Dim res As New List(Of Node)
        Dim i As Integer = 0
        While i < items.Count
            Dim n As Node = items(i)
            Dim nxt As Node = If(i + 1 < items.Count, items(i + 1), Nothing)
            Dim isCall As Boolean = nxt IsNot Nothing AndAlso nxt.Kind = Kind.Group AndAlso n.Kind = Kind.Word
            Dim fname As String = If(isCall, n.Text.ToLowerInvariant, "")
            ' COLLATE and the collation name after it are dropped, so the expression compares
            ' under MariaDB's collation rather than the one named.
            If n.IsWord("collate") Then
                i += 2
                Continue While
            End If
            If isCall AndAlso fname = "cast" Then
                res.Add(CastOf(nxt.Items))
                i += 2
                Continue While
            End If
            If isCall AndAlso fname = "convert" Then
                Dim args As List(Of List(Of Node)) = SplitArgs(nxt.Items)
                Dim t As String = MapType(args(0))
                res.Add(Node.MakeRaw("cast(" & Sql.Emit(TranslateList(args(1), False)) & " as " & t & ")", t.StartsWith("char")))
                i += 2
                Continue While
            End If
            If isCall AndAlso fname = "object_id" AndAlso nxt.Items.Count = 1 AndAlso nxt.Items(0).Kind = Kind.Str Then
                ' Unlike SQL Server's OBJECT_ID, which gives NULL for an object that does not
                ' exist, this gives a crc32 of database and name for any name with a known schema,
                ' whether the table exists or not.
                res.Add(Node.MakeRaw(ObjectId(nxt.Items(0).Text)))
                i += 2
                Continue While
            End If
            If ddl AndAlso (n.Kind = Kind.Word OrElse (n.Kind = Kind.Name AndAlso n.Parts.Count = 1)) AndAlso typeNames.Contains(n.LastPart) Then
                Dim t As String = n.LastPart
                Select Case t
                    Case "money" : t = "decimal(19,4)"
                    Case "float" : t = "double"
                    Case "tinyint" : t = "tinyint unsigned"
                    Case "nvarchar" : t = "varchar"
                    Case "nchar" : t = "char"
                End Select
                res.Add(Node.MakeRaw(t))
                i += 1
                Continue While
            End If
            If n.Kind = Kind.Group OrElse n.Kind = Kind.CaseExpr Then
                n = New Node(n.Kind, "") With {.Items = TranslateList(n.Items, ddl)}
            End If
            If isCall Then
                Dim g As Node = New Node(Kind.Group, "") With {.Items = TranslateList(nxt.Items, ddl)}
                Select Case fname
                    Case "isnull"
                        res.Add(New Node(Kind.Word, "ifnull"))
                        res.Add(g)
                        i += 2
                        Continue While
                    Case "len"
                        res.Add(Node.MakeRaw("char_length(rtrim(" & Sql.Emit(g.Items) & "))"))
                        i += 2
                        Continue While
                    Case "datediff"
                        res.Add(Node.MakeRaw(DateDiff(SplitArgs(g.Items))))
                        i += 2
                        Continue While
                    Case "char"
                        If Not ddl Then
                            res.Add(Node.MakeRaw("char(" & Sql.Emit(g.Items) & " using utf8mb4)", True))
                            i += 2
                            Continue While
                        End If
                End Select
                res.Add(n)
                res.Add(g)
                i += 2
                Continue While
            End If
            If n.Kind = Kind.Str Then
                Dim m As Match = Regex.Match(n.Text, "^(\d{1,2})/(\d{1,2})/(\d{4})$")
                If m.Success Then n = New Node(Kind.Str, String.Format("{0}-{1:00}-{2:00}", m.Groups(3).Value, CInt(m.Groups(1).Value), CInt(m.Groups(2).Value)))
            End If
            If n.IsIdent Then
                Dim catalog As String = CatalogTable(n)
                If catalog IsNot Nothing Then
                    res.Add(Node.MakeRaw(catalog))
                    If nxt Is Nothing OrElse Not (nxt.IsIdent OrElse nxt.IsWord("as")) Then res.Add(Node.MakeRaw(n.LastPart))
                    i += 1
                    Continue While
                End If
                If n.Kind = Kind.Name Then n = NormalName(n)
            End If
            res.Add(n)
            i += 1
        End While
        Top(res)
        StarAfterComma(res)
        Return Concat(res)
    End Function

    ' SQL Server's schema-qualified names on MariaDB, where each database holds its tables.
    Private Function NormalName(ByVal n As Node) As Node
        Dim p As New List(Of String)(n.Parts)
        If p.Count = 4 Then
            p.RemoveAt(1)
        ElseIf p.Count = 3 AndAlso IsSchema(p(1)) Then
            p.RemoveAt(1)
        ElseIf p.Count >= 2 AndAlso IsSchema(p(0)) Then
            p.RemoveAt(0)
        End If
        Return New Node(Kind.Name, "") With {.Parts = p}
    End Function

    Private Function IsSchema(ByVal s As String) As Boolean
        Return schemas.Contains(s.ToLowerInvariant)
    End Function

    ' sysobjects, sys.sysdatabases and INFORMATION_SCHEMA.COLUMNS as SQL Server shows them.
    Private Function CatalogTable(ByVal n As Node) As String
        Dim p As List(Of String) = If(n.Kind = Kind.Name, n.Parts, New List(Of String) From {n.Text})
        Dim last As String = p(p.Count - 1).ToLowerInvariant
        Dim db As String = If(p.Count >= 3, p(0).ToLowerInvariant, CurrentDb)
        If last = "sysobjects" AndAlso (p.Count = 1 OrElse IsSchema(p(p.Count - 2))) Then
            ' Every row of information_schema.tables, views included, shows as type U with a crc32
            ' id, where SQL Server's sysobjects lists each object kind with its own type code and
            ' id.
            Return "(select crc32(concat(table_schema,'.',table_name)) as id, table_name as name, 'U' as type, 'U' as xtype from information_schema.tables where table_schema = '" & db & "')"
        End If
        If last = "sysdatabases" AndAlso p.Count >= 2 AndAlso p(p.Count - 2).ToLowerInvariant = "sys" Then
            ' Only the name column is given, unlike SQL Server's sys.sysdatabases.
            Return "(select schema_name as name from information_schema.schemata)"
        End If
        If last = "columns" AndAlso p.Count >= 2 AndAlso p(p.Count - 2).ToLowerInvariant = "information_schema" Then
            ' Only these four columns are given and TABLE_SCHEMA is always dbo, where SQL Server's
            ' INFORMATION_SCHEMA.COLUMNS has many more columns and the real schema.
            Return "(select table_name as TABLE_NAME, 'dbo' as TABLE_SCHEMA, column_name as COLUMN_NAME, character_maximum_length as CHARACTER_MAXIMUM_LENGTH from information_schema.columns where table_schema = '" & db & "')"
        End If
        Return Nothing
    End Function

    ' OBJECT_ID reads brackets as SQL Server does: [post.dbo].[IY] is object IY of a schema
    ' called "post.dbo", which does not exist.
    Private Function ObjectId(ByVal name As String) As String
        Dim parts As New List(Of String)
        Dim sb As New StringBuilder
        Dim inBr As Boolean = False
        For Each c As Char In name
            If c = "["c Then
                inBr = True
            ElseIf c = "]"c Then
                inBr = False
            ElseIf c = "."c AndAlso Not inBr Then
                parts.Add(sb.ToString)
                sb.Clear()
            Else
                sb.Append(c)
            End If
        Next
        parts.Add(sb.ToString)
        While parts.Count < 3 : parts.Insert(0, If(parts.Count = 2, CurrentDb, "dbo")) : End While
        If parts.Count > 3 OrElse Not IsSchema(parts(1)) Then Return "NULL"
        Return "crc32('" & (parts(0) & "." & parts(2)).ToLowerInvariant.Replace("'", "''") & "')"
    End Function

    Private Function CastOf(ByVal items As List(Of Node)) As Node
        Dim k As Integer = items.FindLastIndex(Function(x) x.IsWord("as"))
        Dim t As String = MapType(items.GetRange(k + 1, items.Count - k - 1))
        Return Node.MakeRaw("cast(" & Sql.Emit(TranslateList(items.GetRange(0, k), False)) & " as " & t & ")", t.StartsWith("char"))
    End Function

    ' A T-SQL type as a MariaDB cast target. Text types without a length are 30 long.
    Private Function MapType(ByVal t As List(Of Node)) As String
        Dim name As String = t(0).LastPart
        Dim args As String = If(t.Count > 1 AndAlso t(1).Kind = Kind.Group, Sql.Emit(t(1).Items), "")
        Select Case name
            Case "varchar", "nvarchar", "char", "nchar"
                ' A max length becomes 30 here, where SQL Server keeps varchar(max) unbounded and
                ' gives 30 only to a type written without a length.
                Return "char(" & If(args = "" OrElse args.ToLowerInvariant = "max", "30", args) & ")"
            Case "int", "integer", "bigint", "smallint", "tinyint"
                Return "signed"
            Case "float", "real"
                Return "double"
            Case "money"
                Return "decimal(19,4)"
            Case "decimal", "numeric"
                Return "decimal(" & If(args = "", "18,0", args) & ")"
            Case "date"
                Return "date"
        End Select
        ' Any type not named above, bit included, becomes datetime, unlike SQL Server.
        Return "datetime"
    End Function

    ' datediff counts the boundaries crossed between the two dates.
    Private Function DateDiff(ByVal args As List(Of List(Of Node))) As String
        Dim a As String = Sql.Emit(args(1))
        Dim b As String = Sql.Emit(args(2))
        Select Case args(0)(0).LastPart
            Case "m", "mm", "month"
                Return "period_diff(date_format(" & b & ",'%Y%m'),date_format(" & a & ",'%Y%m'))"
            Case "yy", "yyyy", "year"
                Return "(year(" & b & ")-year(" & a & "))"
        End Select
        ' Dateparts other than month and year, such as hour, week or quarter, are all counted in
        ' days here, where SQL Server counts the named unit.
        Return "datediff(" & b & "," & a & ")"
    End Function

    Private Function SplitArgs(ByVal items As List(Of Node)) As List(Of List(Of Node))
        Dim res As New List(Of List(Of Node)) From {New List(Of Node)}
        For Each n As Node In items
            If n.IsOp(",") Then
                res.Add(New List(Of Node))
            Else
                res(res.Count - 1).Add(n)
            End If
        Next
        Return res
    End Function

    ' SELECT TOP n ... becomes SELECT ... LIMIT n, at the end of that SELECT.
    Private Sub Top(ByVal items As List(Of Node))
        For i As Integer = 1 To items.Count - 2
            ' Only TOP followed by a number literal is rewritten, so TOP with a parenthesized
            ' expression or a variable, which SQL Server accepts, passes through unchanged.
            If items(i).IsWord("top") AndAlso items(i - 1).IsWord("select", "distinct") AndAlso items(i + 1).Kind = Kind.Num Then
                Dim n As String = items(i + 1).Text
                items.RemoveRange(i, 2)
                Dim e As Integer = items.FindIndex(i, Function(x) x.IsWord("union", "except", "intersect"))
                items.Insert(If(e < 0, items.Count, e), Node.MakeRaw("limit " & n))
                Return
            End If
        Next
    End Sub

    ' SELECT 'x' as r, * FROM (q) a: MariaDB takes a bare * only first, so it becomes a.*.
    Private Sub StarAfterComma(ByVal items As List(Of Node))
        For i As Integer = 1 To items.Count - 1
            If items(i).IsOp("*") AndAlso items(i - 1).IsOp(",") Then
                Dim f As Integer = items.FindIndex(i, Function(x) x.IsWord("from"))
                If f < 0 OrElse f + 1 >= items.Count Then Return
                Dim j As Integer = f + 2
                If j < items.Count AndAlso items(j).IsWord("as") Then j += 1
                Dim tAlias As String
                If j < items.Count AndAlso items(j).IsIdent Then
                    tAlias = items(j).LastPart
                Else
                    tAlias = items(f + 1).LastPart
                End If
                items(i) = Node.MakeRaw("`" & tAlias & "`.*")
            End If
        Next
    End Sub

    ' String + becomes concat(); + between numbers stays. A run of operands joined by + is text
    ' when one of them is known to be text.
    Private Function Concat(ByVal items As List(Of Node)) As List(Of Node)
        ' A + after an operator or at the start is unary (as in ++).
        For i As Integer = items.Count - 1 To 0 Step -1
            If items(i).IsOp("+") AndAlso (i = 0 OrElse items(i - 1).Kind = Kind.Op OrElse (items(i - 1).Kind = Kind.Word AndAlso Sql.IsKeyword(items(i - 1).Text) AndAlso Not items(i - 1).IsWord("null"))) Then
                items.RemoveAt(i)
            End If
        Next
        Dim res As New List(Of Node)
        Dim k As Integer = 0
        While k < items.Count
            Dim terms As New List(Of List(Of Node))
            Dim e As Integer = Primary(items, k)
            If e < 0 Then
                res.Add(items(k))
                k += 1
                Continue While
            End If
            terms.Add(items.GetRange(k, e - k))
            Dim onlyPlus As Boolean = True
            While e < items.Count - 1 AndAlso items(e).Kind = Kind.Op AndAlso "+-*/%".Contains(items(e).Text)
                Dim e2 As Integer = Primary(items, e + 1)
                If e2 < 0 Then Exit While
                If items(e).IsOp("+") Then
                    terms.Add(items.GetRange(e + 1, e2 - e - 1))
                Else
                    If Not items(e).IsOp("*", "/", "%") Then onlyPlus = False
                    terms(terms.Count - 1).AddRange(items.GetRange(e, e2 - e))
                End If
                e = e2
            End While
            ' SQL Server picks string + from the operands' data types; here only syntax decides,
            ' so two text columns or variables joined by + stay + and MariaDB adds them as
            ' numbers.
            If terms.Count > 1 AndAlso onlyPlus AndAlso terms.Any(Function(t) IsText(t)) Then
                res.Add(Node.MakeRaw("concat(" & String.Join(",", terms.Select(Function(t) Sql.Emit(t))) & ")", True))
            Else
                res.AddRange(items.GetRange(k, e - k))
            End If
            k = e
        End While
        Return res
    End Function

    ' The end of the operand that starts at k, or -1 when none starts there.
    Private Function Primary(ByVal items As List(Of Node), ByVal k As Integer) As Integer
        If k >= items.Count Then Return -1
        Dim n As Node = items(k)
        If n.IsOp("-") Then Return Primary(items, k + 1)
        Select Case n.Kind
            Case Kind.Str, Kind.Num, Kind.Var, Kind.Group, Kind.CaseExpr, Kind.Raw
                Return k + 1
            Case Kind.Name
                Return If(k + 1 < items.Count AndAlso items(k + 1).Kind = Kind.Group, k + 2, k + 1)
            Case Kind.Word
                If k + 1 < items.Count AndAlso items(k + 1).Kind = Kind.Group AndAlso (Not Sql.IsKeyword(n.Text) OrElse n.IsWord("left", "right")) Then Return k + 2
                If n.IsWord("null") OrElse Not Sql.IsKeyword(n.Text) Then Return k + 1
        End Select
        Return -1
    End Function

    Private Function IsText(ByVal t As List(Of Node)) As Boolean
        If t.Count = 0 Then Return False
        Dim n As Node = t(0)
        Select Case n.Kind
            Case Kind.Str : Return t.Count = 1
            Case Kind.Raw : Return n.IsString
            Case Kind.CaseExpr
                For i As Integer = 1 To n.Items.Count - 1
                    If n.Items(i - 1).IsWord("then", "else") AndAlso IsText(New List(Of Node) From {n.Items(i)}) Then Return True
                Next
            Case Kind.Group
                Return IsText(n.Items)
            Case Kind.Word
                If t.Count = 2 AndAlso stringFuncs.Contains(n.Text) Then Return True
                If t.Count = 2 AndAlso n.IsWord("ifnull", "coalesce") Then Return SplitArgs(t(1).Items).Any(Function(a) IsText(a))
        End Select
        Return False
    End Function
End Class
