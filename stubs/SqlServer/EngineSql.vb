' Part of the SQL Server stand-in (stubs/SqlServer): the tokenizer and parser of T-SQL batches,
' standing in for SQL Server's parser for the few statements the program sends.

Friend Enum SqlTokenKind
    Word        ' plain identifier or keyword
    Quoted      ' [bracketed] or "double-quoted" identifier
    Str         ' 'literal' or N'literal'
    Number
    Variable    ' @name or @@name
    Symbol
    EndOfBatch
End Enum

Friend Class SqlToken
    Public Kind As SqlTokenKind
    Public Text As String

    Public Sub New(kind As SqlTokenKind, text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub

    ''' <summary>True for the plain word w in any case (never for a quoted identifier).</summary>
    Public Function IsWord(w As String) As Boolean
        Return Kind = SqlTokenKind.Word AndAlso Text.Equals(w, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function IsSymbol(s As String) As Boolean
        Return Kind = SqlTokenKind.Symbol AndAlso Text = s
    End Function
End Class

' ---- Statements and expressions the parser produces ----

Friend MustInherit Class SqlExpr
End Class

Friend Class LiteralExpr
    Inherits SqlExpr
    Public Value As Object
    Public Sub New(value As Object)
        Me.Value = value
    End Sub
End Class

Friend Class VariableExpr
    Inherits SqlExpr
    Public Name As String
End Class

''' <summary>A column, as written: Qualifier is the table name or alias before the last dot, or "".</summary>
Friend Class ColumnExpr
    Inherits SqlExpr
    Public Qualifier As String
    Public Name As String
End Class

Friend Class CountExpr
    Inherits SqlExpr
End Class

Friend Class FunctionExpr
    Inherits SqlExpr
    Public Name As String
    Public Args As New List(Of SqlExpr)
End Class

''' <summary>A column reference resolved to the index of its table in the FROM list and of its column there.</summary>
Friend Class BoundColumn
    Inherits SqlExpr
    Public Source As Integer
    Public Index As Integer
    Public Type As Type
End Class

''' <summary>left = right; SQL Server's "a = b" in ON and WHERE.</summary>
Friend Class SqlCondition
    Public Left As SqlExpr
    Public Right As SqlExpr
End Class

Friend Class SelectItem
    Public Star As Boolean
    Public Value As SqlExpr
    Public ColumnAlias As String
End Class

Friend Class SourceRef
    Public Parts As New List(Of String)
    Public TableAlias As String
    Public JoinOn As New List(Of SqlCondition)
End Class

Friend MustInherit Class SqlStatement
End Class

Friend Class SelectStatement
    Inherits SqlStatement
    Public Distinct As Boolean
    Public Items As New List(Of SelectItem)
    ''' <summary>The FROM table first, then each joined table with its ON conditions.</summary>
    Public Sources As New List(Of SourceRef)
    Public Where As New List(Of SqlCondition)
End Class

Friend Class ExecArg
    Public Name As String   ' "@name" for "@name = value", else Nothing
    Public Value As SqlExpr
End Class

Friend Class ExecStatement
    Inherits SqlStatement
    Public Parts As New List(Of String)
    Public Args As New List(Of ExecArg)
End Class

Friend Class FileSpec
    Public IsLog As Boolean
    Public LogicalName As String
    Public FileName As String
End Class

Friend Class CreateDatabaseStatement
    Inherits SqlStatement
    Public Name As String
    Public Files As New List(Of FileSpec)
    Public Collation As String
End Class

Friend Class DropDatabaseStatement
    Inherits SqlStatement
    Public Names As New List(Of String)
End Class

Friend Class AlterRecoveryStatement
    Inherits SqlStatement
    Public Name As String
    Public Model As String
End Class

Friend Class CreateUserStatement
    Inherits SqlStatement
    Public Name As String
    Public LoginName As String
    Public DefaultSchema As String
End Class

Friend Class DropUserStatement
    Inherits SqlStatement
    Public Name As String
End Class

Friend Class CreateTableStatement
    Inherits SqlStatement
    Public Parts As New List(Of String)
    Public Columns As New List(Of String())   ' name, type
    Public KeyColumns As New List(Of String)
End Class

Friend Class ReconfigureStatement
    Inherits SqlStatement
End Class

''' <summary>
''' Turns the text of one batch into statements. Errors are thrown as SqlError, with the numbers
''' SQL Server uses (102 and 156 for syntax, 105 for an open quote).
''' </summary>
Friend Class SqlParser
    Private ReadOnly tokens As List(Of SqlToken)
    Private pos As Integer

    ''' <summary>Reserved keywords of T-SQL that this parser may meet; they cannot be bare names.</summary>
    Private Shared ReadOnly Reserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "add", "all", "alter", "and", "as", "asc", "backup", "begin", "by", "check", "clustered",
        "collate", "column", "constraint", "create", "database", "default", "delete", "desc",
        "distinct", "drop", "else", "end", "exec", "execute", "exists", "file", "for", "foreign",
        "from", "grant", "group", "having", "if", "in", "index", "inner", "insert", "into", "is",
        "join", "key", "left", "like", "nonclustered", "not", "null", "on", "or", "order", "outer",
        "primary", "proc", "procedure", "reconfigure", "references", "restore", "right", "select",
        "set", "table", "top", "union", "unique", "update", "use", "user", "values", "where", "with"}

    Public Sub New(sql As String)
        tokens = Tokenize(sql)
    End Sub

    ''' <summary>All statements of the batch, in order.</summary>
    Public Function ParseBatch() As List(Of SqlStatement)
        Dim statements As New List(Of SqlStatement)
        Do
            While Peek.IsSymbol(";") : pos += 1 : End While
            If Peek.Kind = SqlTokenKind.EndOfBatch Then Exit Do
            statements.Add(ParseStatement(statements.Count = 0))
        Loop
        Return statements
    End Function

    Private Function ParseStatement(first As Boolean) As SqlStatement
        Dim t As SqlToken = Peek
        If t.Kind = SqlTokenKind.Word Then
            Select Case t.Text.ToLower
                Case "select" : Return ParseSelect()
                Case "exec", "execute" : pos += 1 : Return ParseExec()
                Case "create"
                    pos += 1
                    If Accept("database") Then Return ParseCreateDatabase()
                    If Accept("user") Then Return ParseCreateUser()
                    If Accept("table") Then Return ParseCreateTable()
                    Throw SyntaxError(Peek)
                Case "drop"
                    pos += 1
                    If Accept("database") Then
                        Dim d As New DropDatabaseStatement
                        Do : d.Names.Add(Identifier()) : Loop While AcceptSymbol(",")
                        Return d
                    End If
                    If Accept("user") Then Return New DropUserStatement With {.Name = Identifier()}
                    Throw SyntaxError(Peek)
                Case "alter"
                    pos += 1
                    Expect("database")
                    Dim a As New AlterRecoveryStatement With {.Name = Identifier()}
                    Expect("set")
                    Expect("recovery")
                    ' Only SET RECOVERY is accepted here. Any other ALTER DATABASE option that SQL
                    ' Server takes, such as SET SINGLE_USER, is a syntax error in this stub.
                    If Peek.IsWord("full") OrElse Peek.IsWord("bulk_logged") OrElse Peek.IsWord("simple") Then
                        a.Model = Take().Text.ToUpper
                    Else
                        Throw SyntaxError(Peek)
                    End If
                    Return a
                Case "reconfigure"
                    pos += 1
                    If Accept("with") Then Expect("override")
                    Return New ReconfigureStatement
            End Select
        End If
        ' A procedure name alone at the start of a batch is an EXEC, as in SQL Server.
        If first AndAlso IsName(t) Then Return ParseExec()
        Throw SyntaxError(t)
    End Function

    ' ---- SELECT ----

    Private Function ParseSelect() As SelectStatement
        Dim s As New SelectStatement
        Expect("select")
        If Accept("distinct") Then s.Distinct = True Else Accept("all")
        Do
            Dim item As New SelectItem
            If AcceptSymbol("*") Then
                item.Star = True
            Else
                item.Value = ParseExpr()
                If Accept("as") Then
                    item.ColumnAlias = If(Peek.Kind = SqlTokenKind.Str, Take().Text, Identifier())
                ElseIf IsName(Peek) OrElse Peek.Kind = SqlTokenKind.Str Then
                    item.ColumnAlias = Take().Text
                End If
            End If
            s.Items.Add(item)
        Loop While AcceptSymbol(",")
        If Accept("from") Then
            s.Sources.Add(ParseSource())
            Do
                ' Only INNER JOIN and bare JOIN are parsed. SQL Server also accepts these where
                ' this stub throws a syntax error: LEFT, RIGHT and OUTER joins, TOP, GROUP BY and
                ' ORDER BY.
                If Accept("inner") Then
                    Expect("join")
                ElseIf Not Accept("join") Then
                    Exit Do
                End If
                Dim j As SourceRef = ParseSource()
                Expect("on")
                j.JoinOn = ParseConditions()
                s.Sources.Add(j)
            Loop
        End If
        If Accept("where") Then s.Where = ParseConditions()
        Return s
    End Function

    Private Function ParseSource() As SourceRef
        Dim r As New SourceRef With {.Parts = MultiPartName()}
        If Accept("as") Then
            r.TableAlias = Identifier()
        ElseIf IsName(Peek) Then
            r.TableAlias = Take().Text
        End If
        Return r
    End Function

    ''' <summary>cond [and cond ...]; a condition may stand in parentheses.</summary>
    Private Function ParseConditions() As List(Of SqlCondition)
        Dim list As New List(Of SqlCondition)
        Do
            If AcceptSymbol("(") Then
                list.AddRange(ParseConditions())
                ExpectSymbol(")")
            Else
                Dim c As New SqlCondition With {.Left = ParseExpr()}
                ' Each condition must be "expr = expr", joined only by AND. SQL Server also
                ' accepts other comparisons, OR, NOT, IS NULL, LIKE and IN, which are syntax
                ' errors here.
                ExpectSymbol("=")
                c.Right = ParseExpr()
                list.Add(c)
            End If
        Loop While Accept("and")
        Return list
    End Function

    Private Function ParseExpr() As SqlExpr
        Dim t As SqlToken = Peek
        Select Case t.Kind
            Case SqlTokenKind.Str
                pos += 1
                Return New LiteralExpr(t.Text)
            Case SqlTokenKind.Number
                pos += 1
                Return New LiteralExpr(NumberValue(t.Text))
            Case SqlTokenKind.Variable
                pos += 1
                Return New VariableExpr With {.Name = t.Text}
            Case SqlTokenKind.Symbol
                If t.Text = "-" AndAlso PeekAt(1).Kind = SqlTokenKind.Number Then
                    pos += 2
                    Return New LiteralExpr(NumberValue("-" & PeekAt(-1).Text))
                End If
                If t.Text = "(" Then
                    pos += 1
                    Dim e As SqlExpr = ParseExpr()
                    ExpectSymbol(")")
                    Return e
                End If
            Case SqlTokenKind.Word, SqlTokenKind.Quoted
                If t.IsWord("null") Then
                    pos += 1
                    Return New LiteralExpr(Nothing)
                End If
                If t.Kind = SqlTokenKind.Word AndAlso PeekAt(1).IsSymbol("(") AndAlso Not Reserved.Contains(t.Text) Then
                    pos += 2
                    If t.IsWord("count") Then
                        ExpectSymbol("*")
                        ExpectSymbol(")")
                        Return New CountExpr
                    End If
                    Dim f As New FunctionExpr With {.Name = t.Text}
                    If Not AcceptSymbol(")") Then
                        Do : f.Args.Add(ParseExpr()) : Loop While AcceptSymbol(",")
                        ExpectSymbol(")")
                    End If
                    Return f
                End If
                If IsName(t) Then
                    Dim parts As List(Of String) = MultiPartName()
                    Return New ColumnExpr With {
                        .Name = parts.Last,
                        .Qualifier = String.Join(".", parts.Take(parts.Count - 1))}
                End If
        End Select
        Throw SyntaxError(t)
    End Function

    ' ---- EXEC ----

    ''' <summary>[@ret =] name [arg [, arg ...]] where arg is [@param =] value.</summary>
    Private Function ParseExec() As ExecStatement
        Dim x As New ExecStatement
        If Peek.Kind = SqlTokenKind.Variable AndAlso PeekAt(1).IsSymbol("=") Then pos += 2
        x.Parts = MultiPartName()
        If Not StartsArgument(Peek) Then Return x
        Do
            Dim a As New ExecArg
            If Peek.Kind = SqlTokenKind.Variable AndAlso PeekAt(1).IsSymbol("=") Then
                a.Name = Take().Text
                pos += 1
            End If
            Dim t As SqlToken = Peek
            If t.Kind = SqlTokenKind.Word AndAlso Not t.IsWord("null") AndAlso Not Reserved.Contains(t.Text) OrElse t.Kind = SqlTokenKind.Quoted Then
                pos += 1
                a.Value = New LiteralExpr(t.Text)       ' exec p name: a bare name passes as a string
            Else
                a.Value = ParseExpr()
            End If
            If Not Accept("output") Then Accept("out")
            x.Args.Add(a)
        Loop While AcceptSymbol(",")
        Return x
    End Function

    Private Function StartsArgument(t As SqlToken) As Boolean
        Select Case t.Kind
            Case SqlTokenKind.Str, SqlTokenKind.Number, SqlTokenKind.Variable, SqlTokenKind.Quoted : Return True
            Case SqlTokenKind.Word : Return t.IsWord("null") OrElse Not Reserved.Contains(t.Text)
            Case SqlTokenKind.Symbol : Return t.Text = "-"
        End Select
        Return False
    End Function

    ' ---- CREATE / DROP ----

    ''' <summary>name [on [primary] (spec) [, (spec)]] [log on (spec) [, (spec)]] [collate name]</summary>
    Private Function ParseCreateDatabase() As CreateDatabaseStatement
        Dim c As New CreateDatabaseStatement With {.Name = Identifier()}
        If Accept("on") Then
            Accept("primary")
            Do : c.Files.Add(ParseFileSpec(False)) : Loop While AcceptSymbol(",")
        End If
        If Accept("log") Then
            Expect("on")
            Do : c.Files.Add(ParseFileSpec(True)) : Loop While AcceptSymbol(",")
        End If
        If Accept("collate") Then c.Collation = Identifier()
        Return c
    End Function

    ''' <summary>( name = x, filename = 'path', size = 10MB, maxsize = unlimited, filegrowth = 10% )</summary>
    Private Function ParseFileSpec(isLog As Boolean) As FileSpec
        Dim f As New FileSpec With {.IsLog = isLog}
        ExpectSymbol("(")
        Do
            Dim key As SqlToken = Take()
            If key.Kind <> SqlTokenKind.Word Then Throw SyntaxError(key)
            ExpectSymbol("=")
            Select Case key.Text.ToLower
                Case "name"
                    f.LogicalName = If(Peek.Kind = SqlTokenKind.Str, Take().Text, Identifier())
                Case "filename"
                    If Peek.Kind <> SqlTokenKind.Str Then Throw SyntaxError(Peek)
                    f.FileName = Take().Text
                Case "size", "maxsize", "filegrowth"
                    If Peek.Kind = SqlTokenKind.Number Then
                        pos += 1
                        If Not AcceptSymbol("%") Then
                            If Peek.IsWord("kb") OrElse Peek.IsWord("mb") OrElse Peek.IsWord("gb") OrElse Peek.IsWord("tb") Then pos += 1
                        End If
                    ElseIf Not (key.IsWord("maxsize") AndAlso Accept("unlimited")) Then
                        Throw SyntaxError(Peek)
                    End If
                Case Else
                    Throw SyntaxError(key)
            End Select
        Loop While AcceptSymbol(",")
        ExpectSymbol(")")
        Return f
    End Function

    ''' <summary>name [for|from login login] [with default_schema = schema]</summary>
    Private Function ParseCreateUser() As CreateUserStatement
        Dim u As New CreateUserStatement With {.Name = Identifier()}
        If Accept("for") OrElse Accept("from") Then
            Expect("login")
            u.LoginName = Identifier()
        End If
        If Accept("with") Then
            Expect("default_schema")
            ExpectSymbol("=")
            u.DefaultSchema = Identifier()
        End If
        Return u
    End Function

    ''' <summary>
    ''' name ( column type ..., [constraint name] primary key [clustered] (col [asc], ...) ... ) [on fg].
    ''' Past a column's name and type, and past a key's column list, everything up to the next comma
    ''' outside parentheses is skipped.
    ''' </summary>
    Private Function ParseCreateTable() As CreateTableStatement
        Dim c As New CreateTableStatement With {.Parts = MultiPartName()}
        ExpectSymbol("(")
        Do
            If Accept("constraint") Then Identifier()
            If Accept("primary") Then
                Expect("key")
                If Not Accept("clustered") Then Accept("nonclustered")
                ExpectSymbol("(")
                Do
                    c.KeyColumns.Add(Identifier())
                    If Not Accept("asc") Then Accept("desc")
                Loop While AcceptSymbol(",")
                ExpectSymbol(")")
            ElseIf Peek.IsWord("unique") OrElse Peek.IsWord("foreign") OrElse Peek.IsWord("check") Then
                ' other table constraints: skipped below
            Else
                Dim name As String = Identifier()
                Dim type As String = Identifier()
                If AcceptSymbol("(") Then
                    Dim size As New List(Of String)
                    Do : size.Add(Take().Text) : Loop While AcceptSymbol(",")
                    ExpectSymbol(")")
                    type &= "(" & String.Join(",", size) & ")"
                End If
                c.Columns.Add(New String() {name, type})
            End If
            ' Past a column's name and type, any tokens are accepted up to the next top-level
            ' comma or closing parenthesis. SQL Server rejects a malformed column definition, but
            ' this stub never checks those tokens.
            SkipToItemEnd()
        Loop While AcceptSymbol(",")
        ExpectSymbol(")")
        If Accept("on") Then
            If Not Accept("primary") Then Identifier()
        End If
        Return c
    End Function

    Private Sub SkipToItemEnd()
        Dim depth As Integer = 0
        Do
            Dim t As SqlToken = Peek
            If t.Kind = SqlTokenKind.EndOfBatch Then Throw SyntaxError(t)
            If t.IsSymbol("(") Then depth += 1
            If t.IsSymbol(")") Then
                If depth = 0 Then Exit Do
                depth -= 1
            End If
            If t.IsSymbol(",") AndAlso depth = 0 Then Exit Do
            pos += 1
        Loop
    End Sub

    ' ---- Token helpers ----

    Private Function Peek() As SqlToken
        Return tokens(pos)
    End Function

    Private Function PeekAt(offset As Integer) As SqlToken
        Return tokens(Math.Max(0, Math.Min(pos + offset, tokens.Count - 1)))
    End Function

    Private Function Take() As SqlToken
        Dim t As SqlToken = tokens(pos)
        If t.Kind <> SqlTokenKind.EndOfBatch Then pos += 1
        Return t
    End Function

    Private Function Accept(word As String) As Boolean
        If Not Peek.IsWord(word) Then Return False
        pos += 1
        Return True
    End Function

    Private Function AcceptSymbol(s As String) As Boolean
        If Not Peek.IsSymbol(s) Then Return False
        pos += 1
        Return True
    End Function

    Private Sub Expect(word As String)
        If Not Accept(word) Then Throw SyntaxError(Peek)
    End Sub

    Private Sub ExpectSymbol(s As String)
        If Not AcceptSymbol(s) Then Throw SyntaxError(Peek)
    End Sub

    ''' <summary>A name: a plain word that is not a reserved keyword, or a quoted identifier.</summary>
    Private Function IsName(t As SqlToken) As Boolean
        Return t.Kind = SqlTokenKind.Quoted OrElse t.Kind = SqlTokenKind.Word AndAlso Not Reserved.Contains(t.Text)
    End Function

    Private Function Identifier() As String
        If Not IsName(Peek) Then Throw SyntaxError(Peek)
        Return Take().Text
    End Function

    ''' <summary>a[.b[.c]]; an empty part is allowed in the middle, as in master..xp_cmdshell.</summary>
    Private Function MultiPartName() As List(Of String)
        Dim parts As New List(Of String) From {Identifier()}
        While AcceptSymbol(".")
            parts.Add(If(Peek.IsSymbol("."), "", Identifier()))
        End While
        Return parts
    End Function

    Private Shared Function NumberValue(text As String) As Object
        Dim i As Integer, l As Long
        If Integer.TryParse(text, i) Then Return i
        If Long.TryParse(text, l) Then Return l
        ' Anything past the Long range, and every decimal such as "1.5", stays as its text in a
        ' String. SQL Server types such literals as numeric.
        Return text
    End Function

    ''' <summary>102 near a name or literal, 156 near a keyword; at the end of the batch, near the last token.</summary>
    Private Function SyntaxError(t As SqlToken) As SqlError
        If t.Kind = SqlTokenKind.EndOfBatch Then t = If(pos > 0, tokens(pos - 1), t)
        If t.Kind = SqlTokenKind.Word AndAlso Reserved.Contains(t.Text) Then
            Return New SqlError(156, "Incorrect syntax near the keyword '" & t.Text & "'.", 15, 1)
        End If
        Return New SqlError(102, "Incorrect syntax near '" & t.Text & "'.", 15, 1)
    End Function

    ''' <summary>Splits the batch into tokens; comments and white space (new lines too) only separate them.</summary>
    Private Shared Function Tokenize(sql As String) As List(Of SqlToken)
        Dim list As New List(Of SqlToken)
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            Dim nxt As Char = If(i + 1 < sql.Length, sql(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso nxt = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso nxt = "*"c Then
                Dim e As Integer = sql.IndexOf("*/", i + 2)
                If e < 0 Then Throw New SqlError(113, "Missing end comment mark '*/'.", 15, 1)
                i = e + 2
            ElseIf c = "'"c OrElse (c = "N"c OrElse c = "n"c) AndAlso nxt = "'"c Then
                If c <> "'"c Then i += 1
                ' The N prefix is dropped, so N'x' and 'x' give the same Str token. SQL Server
                ' types the first as nvarchar and the second as varchar.
                list.Add(New SqlToken(SqlTokenKind.Str, Quoted(sql, i, "'"c)))
            ElseIf c = "["c Then
                list.Add(New SqlToken(SqlTokenKind.Quoted, Quoted(sql, i, "]"c)))
            ElseIf c = """"c Then
                ' A double-quoted run is always an identifier here, as SQL Server treats it under
                ' QUOTED_IDENTIFIER ON. With that setting OFF, SQL Server reads "abc" as a string
                ' literal instead.
                list.Add(New SqlToken(SqlTokenKind.Quoted, Quoted(sql, i, """"c)))
            ElseIf Char.IsDigit(c) OrElse c = "."c AndAlso Char.IsDigit(nxt) Then
                Dim s As Integer = i
                ' Only digits and dots are read. SQL Server reads 1e5 as one float literal and
                ' 0x1F as one binary literal. Here "1e5" becomes Number "1" then Word "e5", and
                ' "0x1F" becomes Number "0" then Word "x1F".
                While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                list.Add(New SqlToken(SqlTokenKind.Number, sql.Substring(s, i - s)))
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim s As Integer = i
                i += 1
                If c = "@"c AndAlso nxt = "@"c Then i += 1
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_#@$".IndexOf(sql(i)) >= 0) : i += 1 : End While
                list.Add(New SqlToken(If(c = "@"c, SqlTokenKind.Variable, SqlTokenKind.Word), sql.Substring(s, i - s)))
            Else
                Dim two As String = c & nxt
                If two = "<>" OrElse two = "!=" OrElse two = "<=" OrElse two = ">=" Then
                    list.Add(New SqlToken(SqlTokenKind.Symbol, two))
                    i += 2
                Else
                    list.Add(New SqlToken(SqlTokenKind.Symbol, c.ToString))
                    i += 1
                End If
            End If
        End While
        list.Add(New SqlToken(SqlTokenKind.EndOfBatch, ""))
        Return list
    End Function

    ''' <summary>Reads a quoted run starting at the opening character at i; a doubled closer stands for itself.</summary>
    Private Shared Function Quoted(sql As String, ByRef i As Integer, closer As Char) As String
        Dim sb As New StringBuilder
        Dim start As Integer = i
        i += 1
        Do
            If i >= sql.Length Then
                Throw New SqlError(105, "Unclosed quotation mark after the character string '" & sb.ToString & "'.", 15, 1)
            End If
            If sql(i) = closer Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = closer Then
                    sb.Append(closer)
                    i += 2
                Else
                    i += 1
                    Return sb.ToString
                End If
            Else
                sb.Append(sql(i))
                i += 1
            End If
        Loop
    End Function
End Class
