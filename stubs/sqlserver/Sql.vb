''' <summary>
''' The T-SQL text of a batch as a tree: words, names, literals and operators, with every
''' parenthesised group and every CASE ... END as a node of its own.
''' </summary>
Public Enum Kind
    Word     ' keyword or plain identifier
    Name     ' [bracketed] or "quoted" identifier, or a dotted name (Parts)
    Str      ' string literal, Text unescaped
    Num
    Var      ' @variable
    Op
    Group    ' ( ... )
    CaseExpr ' CASE ... END
    Raw      ' MariaDB text made by the rewriting
End Enum

Public Class Node
    Public Kind As Kind
    Public Text As String = ""
    Public Parts As List(Of String)
    Public Items As List(Of Node)
    ' A Raw node that yields text, for the string + rule.
    Public IsString As Boolean

    Public Sub New(ByVal k As Kind, ByVal t As String)
        Kind = k
        Text = t
    End Sub

    Public Shared Function MakeRaw(ByVal t As String, Optional ByVal isStr As Boolean = False) As Node
        Return New Node(Kind.Raw, t) With {.IsString = isStr}
    End Function

    Public Shared Function MakeGroup(ByVal items As List(Of Node)) As Node
        Return New Node(Kind.Group, "") With {.Items = items}
    End Function

    Public Function IsWord(ByVal ParamArray names() As String) As Boolean
        If Kind <> Kind.Word Then Return False
        For Each n As String In names
            If String.Equals(Text, n, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function IsOp(ByVal ParamArray ops() As String) As Boolean
        Return Kind = Kind.Op AndAlso Array.IndexOf(ops, Text) >= 0
    End Function

    ' A word or name that can stand for a table, column or alias.
    Public ReadOnly Property IsIdent As Boolean
        Get
            Return Kind = Kind.Name OrElse (Kind = Kind.Word AndAlso Not Sql.IsKeyword(Text))
        End Get
    End Property

    ' The last part of a name, lower case.
    Public ReadOnly Property LastPart As String
        Get
            If Kind = Kind.Name Then Return Parts(Parts.Count - 1).ToLowerInvariant
            Return Text.ToLowerInvariant
        End Get
    End Property
End Class

Public Module Sql
    Private ReadOnly keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "select", "from", "where", "and", "or", "not", "in", "exists", "on", "as", "by", "group", "order",
        "having", "union", "except", "intersect", "all", "distinct", "top", "set", "values", "into",
        "join", "inner", "left", "right", "outer", "cross", "full", "when", "then", "else", "end", "case",
        "like", "is", "null", "between", "insert", "update", "delete", "create", "drop", "alter", "table",
        "truncate", "if", "declare", "exec", "execute", "with", "desc", "asc", "limit", "bulk", "collate",
        "add", "column", "database", "use"}

    Public Function IsKeyword(ByVal w As String) As Boolean
        Return keywords.Contains(w)
    End Function

    ''' <summary>Splits T-SQL text into tokens.</summary>
    Public Function Tokenize(ByVal s As String) As List(Of Node)
        Dim toks As New List(Of Node)
        Dim i As Integer = 0
        While i < s.Length
            Dim c As Char = s(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "-"c Then
                While i < s.Length AndAlso s(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "*"c Then
                Dim e As Integer = s.IndexOf("*/", i + 2)
                i = If(e < 0, s.Length, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < s.Length AndAlso s(i + 1) = "'"c AndAlso (i = 0 OrElse Not IsWordChar(s(i - 1)))) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder
                i += 1
                While i < s.Length
                    If s(i) = "'"c Then
                        If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then
                            sb.Append("'"c)
                            i += 2
                        Else
                            Exit While
                        End If
                    Else
                        sb.Append(s(i))
                        i += 1
                    End If
                End While
                i += 1
                toks.Add(New Node(Kind.Str, sb.ToString))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close As Char = If(c = "["c, "]"c, """"c)
                ' The first closing bracket or quote ends the name, whereas SQL Server reads ]]
                ' inside brackets and "" inside quotes as one character of the name.
                Dim e As Integer = s.IndexOf(close, i + 1)
                If e < 0 Then e = s.Length
                toks.Add(New Node(Kind.Name, "") With {.Parts = New List(Of String) From {s.Substring(i + 1, e - i - 1)}})
                i = e + 1
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) Then
                Dim st As Integer = i
                ' Only digits and dots are read, so a literal with an exponent such as 1.5E3,
                ' which SQL Server takes as a float, splits into 1.5 and the word E3.
                While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                toks.Add(New Node(Kind.Num, s.Substring(st, i - st)))
            ElseIf IsWordChar(c) OrElse c = "@"c OrElse c = "#"c Then
                Dim st As Integer = i
                i += 1
                While i < s.Length AndAlso (IsWordChar(s(i)) OrElse s(i) = "@"c OrElse s(i) = "#"c OrElse s(i) = "$"c) : i += 1 : End While
                Dim w As String = s.Substring(st, i - st)
                toks.Add(New Node(If(c = "@"c, Kind.Var, Kind.Word), w))
            Else
                Dim two As String = If(i + 1 < s.Length, s.Substring(i, 2), "")
                If two = "<>" OrElse two = "<=" OrElse two = ">=" OrElse two = "!=" Then
                    toks.Add(New Node(Kind.Op, two))
                    i += 2
                Else
                    toks.Add(New Node(Kind.Op, c.ToString))
                    i += 1
                End If
            End If
        End While
        Return JoinNames(toks)
    End Function

    Private Function IsWordChar(ByVal c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c
    End Function

    ' Joins a.b.c (and [a].[b]..c) into one Name node with its parts.
    Private Function JoinNames(ByVal toks As List(Of Node)) As List(Of Node)
        Dim res As New List(Of Node)
        Dim i As Integer = 0
        While i < toks.Count
            Dim t As Node = toks(i)
            If (t.Kind = Kind.Word OrElse t.Kind = Kind.Name) AndAlso i + 1 < toks.Count AndAlso toks(i + 1).IsOp(".") Then
                Dim parts As New List(Of String) From {PartOf(t)}
                While i + 1 < toks.Count AndAlso toks(i + 1).IsOp(".")
                    i += 1
                    If i + 1 < toks.Count AndAlso (toks(i + 1).Kind = Kind.Word OrElse toks(i + 1).Kind = Kind.Name) Then
                        i += 1
                        parts.Add(PartOf(toks(i)))
                    ElseIf i + 1 < toks.Count AndAlso toks(i + 1).IsOp("*") Then
                        i += 1
                        parts.Add("*")
                    Else
                        parts.Add("")
                    End If
                End While
                res.Add(New Node(Kind.Name, "") With {.Parts = parts})
            Else
                res.Add(t)
            End If
            i += 1
        End While
        Return res
    End Function

    Private Function PartOf(ByVal t As Node) As String
        Return If(t.Kind = Kind.Name, t.Parts(0), t.Text)
    End Function

    ''' <summary>Nests parenthesised groups and CASE ... END.</summary>
    Public Function BuildTree(ByVal toks As List(Of Node)) As List(Of Node)
        Dim pos As Integer = 0
        Return ReadList(toks, pos, Nothing)
    End Function

    Private Function ReadList(ByVal toks As List(Of Node), ByRef pos As Integer, ByVal endWith As String) As List(Of Node)
        Dim res As New List(Of Node)
        While pos < toks.Count
            Dim t As Node = toks(pos)
            pos += 1
            If t.IsOp("(") Then
                res.Add(Node.MakeGroup(ReadList(toks, pos, ")")))
            ElseIf t.IsOp(")") AndAlso endWith = ")" Then
                Return res
            ElseIf t.IsWord("case") Then
                Dim items As List(Of Node) = ReadList(toks, pos, "end")
                items.Insert(0, t)
                items.Add(New Node(Kind.Word, "end"))
                res.Add(New Node(Kind.CaseExpr, "") With {.Items = items})
            ElseIf t.IsWord("end") AndAlso endWith = "end" Then
                Return res
            Else
                res.Add(t)
            End If
        End While
        Return res
    End Function

    ''' <summary>MariaDB text of a tree.</summary>
    Public Function Emit(ByVal items As List(Of Node)) As String
        Dim sb As New StringBuilder
        Dim prev As Node = Nothing
        For Each n As Node In items
            Dim t As String = EmitNode(n)
            Dim tight As Boolean = prev Is Nothing OrElse n.IsOp(",", ";") OrElse
                (n.Kind = Kind.Group AndAlso (prev.Kind = Kind.Word OrElse prev.Kind = Kind.Name))
            If Not tight Then sb.Append(" "c)
            sb.Append(t)
            prev = n
        Next
        Return sb.ToString
    End Function

    Private Function EmitNode(ByVal n As Node) As String
        Select Case n.Kind
            Case Kind.Str
                Return "'" & n.Text.Replace("'", "''") & "'"
            Case Kind.Name
                Return String.Join(".", n.Parts.Select(Function(p) If(p = "*", p, "`" & p.Replace("`", "``") & "`")))
            Case Kind.Group
                Return "(" & Emit(n.Items) & ")"
            Case Kind.CaseExpr
                Return Emit(n.Items)
            Case Else
                Return n.Text
        End Select
    End Function

    ''' <summary>Splits a batch into statements, as SQL Server reads them without semicolons.</summary>
    Public Function SplitStatements(ByVal items As List(Of Node)) As List(Of List(Of Node))
        Dim res As New List(Of List(Of Node))
        Dim cur As New List(Of Node)
        For i As Integer = 0 To items.Count - 1
            Dim n As Node = items(i)
            If n.IsOp(";") Then
                If cur.Count > 0 Then res.Add(cur)
                cur = New List(Of Node)
                Continue For
            End If
            If cur.Count > 0 AndAlso StartsStatement(cur, n, If(i + 1 < items.Count, items(i + 1), Nothing)) Then
                res.Add(cur)
                cur = New List(Of Node)
            End If
            cur.Add(n)
        Next
        If cur.Count > 0 Then res.Add(cur)
        Return res
    End Function

    Private Function StartsStatement(ByVal cur As List(Of Node), ByVal n As Node, ByVal nxt As Node) As Boolean
        If n.Kind <> Kind.Word Then Return False
        Dim first As Node = cur(0)
        Dim prev As Node = cur(cur.Count - 1)
        Select Case n.Text.ToLowerInvariant
            Case "select"
                If prev.IsWord("union", "all", "except", "intersect") Then Return False
                If first.IsWord("insert") AndAlso Not cur.Any(Function(x) x.IsWord("select", "values")) Then Return False
                Return True
            Case "set"
                Return Not first.IsWord("update")
            Case "alter"
                Return Not (first.IsWord("alter") AndAlso nxt IsNot Nothing AndAlso nxt.IsWord("column"))
            Case "drop"
                Return Not first.IsWord("alter")
            Case "insert"
                Return Not prev.IsWord("bulk")
            ' Only the words in this Select begin a new statement without a semicolon, so a
            ' statement starting with any other word, such as PRINT or WHILE, which SQL Server
            ' reads as a statement of its own, is joined to the one before.
            Case "update", "delete", "create", "truncate", "if", "else", "declare", "exec", "execute", "bulk", "use"
                Return True
        End Select
        Return False
    End Function
End Module
