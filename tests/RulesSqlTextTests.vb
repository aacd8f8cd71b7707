' SQL text built without a server: CREATE TABLE, DBCC, sp_attach_db and sp_detach_db.
Public Class RulesSqlTextTests
    ''' <summary>
    ''' Tab and CRLF as they appear in the generated SQL.
    ''' </summary>
    Private Const T As String = vbTab, NL As String = vbCrLf

    <Fact>
    Public Sub CreateTableListsColumnsThenTheKeyInColumnOrder()
        Dim tbl As New Table("Orders")
        ' The third argument True shows up as not null. IsPrimaryKey set on Id and on Line puts
        ' both columns into the key.
        tbl.Columns.Add("Id", "int", True).IsPrimaryKey = True
        ' Column.MAX renders as (max).
        tbl.Columns.Add("Note", "nvarchar", False, Column.MAX)
        tbl.Columns.Add("Line", "int", True).IsPrimaryKey = True
        tbl.Columns.Add("Code", "varchar", True, 10)
        ' Every column line ends with a comma. The key section follows the columns and lists the
        ' key columns in the order they were added, Id then Line, each ascending.
        Assert.Equal("create table [Orders](" & NL &
            T & "[Id] [int] not null," & NL &
            T & "[Note] [nvarchar](max)," & NL &
            T & "[Line] [int] not null," & NL &
            T & "[Code] [varchar](10) not null," & NL &
            T & "constraint [PK_Orders] primary key clustered(" & NL &
            T & T & "[Id] asc," & NL &
            T & T & "[Line] asc" & NL &
            T & ") with (pad_index  = off," & NL &
            T & T & "statistics_norecompute  = off," & NL &
            T & T & "ignore_dup_key = off," & NL &
            T & T & "allow_row_locks  = on," & NL &
            T & T & "allow_page_locks  = on) on [primary]" & NL &
            ") on [primary]", tbl.CREATE_TABLE)
    End Sub

    <Fact>
    Public Sub TableWithoutKeysHasNoKeySectionAndDefaultsAreNamedAfterTableAndColumn()
        Dim tbl As New Table("Log")
        ' A text fourth argument is the default value, rendered as a constraint named DF_ followed
        ' by the table name and the column name.
        Dim col As Column = tbl.Columns.Add("State", "int", False, "0")
        Assert.Equal("[State] [int] constraint [DF_Log_State] default 0", col.ToString)
        ' With no key columns the table text ends right after the last column's comma.
        Assert.Equal("create table [Log](" & NL & T & col.ToString & "," & NL & ") on [primary]", tbl.CREATE_TABLE)
    End Sub

    <Theory>
    <InlineData(False, False, "")>
    <InlineData(True, False, ", REPAIR_REBUILD")>
    <InlineData(False, True, ", REPAIR_ALLOW_DATA_LOSS")>
    Public Sub DbccRepairFlagsGiveArgumentsAndEmergencyMode(ByVal rebuild As Boolean, ByVal allowLoss As Boolean, ByVal args As String)
        ' The name o'db]x is upper-cased to O'DB]X. Inside brackets ] doubles to ]], and inside
        ' the checkdb literal ' doubles to ''.
        Dim dbcc As New DBCC With {.Catalog = New Catalog("o'db]x", New Instance("MYSERVER")), .RepairBuild = rebuild, .RepairAllowDataLoss = allowLoss}
        ' Emergency mode is set first only when RepairAllowDataLoss is on.
        Assert.Equal(If(allowLoss, "alter database [O'DB]]X] set emergency" & NL, "") &
            "alter database [O'DB]]X] set single_user with rollback immediate" & NL &
            "dbcc checkdb('O''DB]X'" & args & ") with tableresults" & NL &
            "alter database [O'DB]]X] set online" & NL &
            "alter database [O'DB]]X] set multi_user", dbcc.SQL)
        Assert.True(dbcc.IsValid)
    End Sub

    <Fact>
    Public Sub DbccWithBrokenRulesThrowsBeforeTouchingAConnection()
        Dim dbcc As New DBCC With {.RepairBuild = True, .RepairAllowDataLoss = True}
        ' Both broken rules are listed: the missing catalog, and both repair flags being on.
        Assert.Equal({"No catalog/database was provided", "RepairBuild and RepairAllowDataLoss can't both be true"}, dbcc.BrokenRules.Cast(Of String))
        ' Execute throws on the broken rules before it uses its argument, so Nothing is passed
        ' here.
        Dim ex As BrokenRuleException = Assert.Throws(Of BrokenRuleException)(Sub() dbcc.Execute(Nothing))
        Assert.Equal("Can't execute query:" & NL & "No catalog/database was provided" & NL & "RepairBuild and RepairAllowDataLoss can't both be true", ex.Message)
        Dim cat As New Catalog("mmupdate0", New Instance("MYSERVER"))
        ' The shared Exec with both repair flags on fails the same way, even with a catalog given.
        Assert.Throws(Of BrokenRuleException)(Sub() DBCC.Exec(Nothing, cat, True, True))
    End Sub

    <Fact>
    Public Sub AttachAndDetachDoubleQuotesInTheirLiterals()
        Dim dir As String = IO.Path.GetTempPath
        Dim mdf As New Utility.File(IO.Path.Combine(dir, "it's.mdf")), ldf As New Utility.File(IO.Path.Combine(dir, "it's_log.ldf"))
        Dim NLs As String = Environment.NewLine
        ' Single quotes are doubled in the database name and in both file paths, and the name
        ' keeps its case. Lines are joined with Environment.NewLine, not with the CRLF used by the
        ' other SQL here.
        Assert.Equal("EXEC sp_attach_db @dbname = 'o''db', " & NLs &
            "@filename1 = '" & dir & "it''s.mdf' , " & NLs &
            "@filename2 = '" & dir & "it''s_log.ldf'" & NLs, New sp_attach_db("o'db", mdf, ldf).SQL)
        ' Detaching is a single line with the quote in the name doubled.
        Assert.Equal("exec sp_detach_db @dbname = 'o''db'", New sp_detach_db("o'db").SQL)
    End Sub
End Class
