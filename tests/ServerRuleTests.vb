Imports System.Data.SqlClient

''' <summary>
''' The rules the jobs rest on that need a server: the stand-in answers as SQL Server would.
''' </summary>
<Collection("Database")>
Public Class ServerRuleTests
    Private ReadOnly mserver As StandInFixture

    Public Sub New(ByVal server As StandInFixture)
        mserver = server
        ' xUnit builds a new instance of this class for each test, so Reset runs before every
        ' test.
        server.Reset()
    End Sub

    <Fact>
    Public Sub XpCmdShellAcceptsOnlyAllowedOutput()
        Dim master As Catalog = mserver.SA.Master
        ' Passes because the echoed output contains the allowed substring.
        master.xp_cmdshell("echo processed file: x", "processed file")
        Dim cmd As New xp_cmdshell("echo access denied")
        cmd.AllowSubstringInOutput("processed file")
        ' The output lacks "processed file", so Execute throws.
        Assert.Throws(Of DbCommandException)(Sub() cmd.Execute(master))
        ' The output is still captured after the refusal, including echo's trailing line break.
        Assert.Equal("access denied" & vbCrLf, cmd.Output)
    End Sub

    <Fact>
    Public Sub ScriptsSplitIntoBatchesOnGoLines()
        Dim cat As Catalog = mserver.SA.GetCatalog("SOSHOME2013")
        Dim progress As New List(Of Integer)
        AddHandler cat.BatchProgressUpdate, Sub(p) progress.Add(p)
        cat.ExecuteNonQuery("create table [t1]([c] [int] not null)" & vbCrLf & " go " & vbCrLf & vbCrLf & "GO" & vbCrLf & "create table [t2]([c] [int] not null)")
        ' There are only two reports, ending at 100, because the empty text between the two GO
        ' lines yields no batch of its own.
        Assert.Equal({34, 100}, progress)
        Assert.NotNull(cat.Tables("t1"))
        Assert.NotNull(cat.Tables("t2"))
        ' A GO on the last line without a line break stays in the batch.
        Assert.Throws(Of SqlException)(Function() cat.ExecuteNonQuery("create table [t3]([c] [int] not null)" & vbCrLf & "go"))
    End Sub

    <Fact>
    Public Sub RefusedLoginIsNotRetried()
        Dim master As Catalog = mserver.SA.Master
        master.Instance.SAPassword = "wrong"
        master.RetryFailedConnections = True
        Dim watch As Stopwatch = Stopwatch.StartNew
        ' 18456 is SQL Server's login-failed error number, and it must surface even though retries
        ' are enabled.
        Assert.Equal(18456, Assert.Throws(Of SqlException)(Sub() master.OpenConnection()).Number)
        ' Finishing in under five seconds shows that no retry delay was spent on the refused
        ' login.
        Assert.True(watch.ElapsedMilliseconds < 5000)
    End Sub

    <Fact>
    Public Sub MDFSizeLimitOfExpress2008R2()
        Dim inst As Instance = mserver.SA
        Assert.True(inst.IsExpress)
        Assert.Equal(2008, inst.EditionYear)
        Assert.Equal(New ByteSize("10 GB").Bytes, inst.MDFSizeLimit)
    End Sub

    <Fact>
    Public Sub CatalogReadsItsCompatibilityLevel()
        Assert.Equal(CompatibilityLevel.Sql2008, mserver.SA.GetCatalog("SOSHOME2013").CompatibilityLevel)
    End Sub

    <Fact>
    Public Sub TablesAddWithoutCreateSendsNoCreateTable()
        Dim cat As Catalog = mserver.SA.GetCatalog("SOSHOME2013")
        cat.Tables.Add(New Table("memory_only", cat))
        Assert.NotNull(cat.Tables("memory_only"))
        ' A fresh GetCatalog reads the server's tables, so the earlier Add changed only the first
        ' Catalog object's collection.
        Assert.Null(mserver.SA.GetCatalog("SOSHOME2013").Tables("memory_only"))
    End Sub

    ''' <summary>
    ''' Client sockets of this machine connected to the stand-in's TDS port (14380, hex 382C).
    ''' </summary>
    Private Shared Function ConnectionsToTheServer() As Integer
        ' In /proc/net/tcp, field 2 is the remote address and state 01 means established.
        Return IO.File.ReadAllLines("/proc/net/tcp").Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).
            Count(Function(f) f(2).EndsWith(":382C") AndAlso f(3) = "01")
    End Function

    <Fact>
    Public Sub ListingCatalogsLeavesNoConnectionOpen()
        Dim inst As Instance = mserver.SA
        Dim before As Integer = ConnectionsToTheServer()
        ' Listing three times makes a leaked connection per call show up as growth in the count.
        For i As Integer = 1 To 3
            Assert.Contains("SOSHOME2013", inst.Catalogs.Cast(Of Catalog).Select(Function(c) c.Name))
        Next
        Assert.Equal(before, ConnectionsToTheServer())
    End Sub
End Class
