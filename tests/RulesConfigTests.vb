Imports System.Reflection

' Reads tests/rules-conf.txt, embedded as "rules-conf.txt".
Public Class RulesConfigTests
    ''' <summary>
    ''' A field initializer runs for every test object, so the embedded file is read once per test.
    ''' </summary>
    Private ReadOnly cfg As New Config(Assembly.GetExecutingAssembly, "rules-conf.txt")

    <Fact>
    Public Sub QueryReadsTopLevelKeysIgnoringCaseAndCutsComments()
        ' Values keep their leading, inner and trailing spaces, and keys match ignoring case.
        Assert.Equal("  spaced value  ", cfg.Query("TOP"))
        Assert.Equal(" x", cfg.Query("name"))
        ' A missing key or path gives an empty string, not Nothing.
        Assert.Equal("", cfg.Query("missing"))
        Assert.Equal("", cfg.Query("/nope/port"))
        ' A nested key is not found by its bare name at the top level, and leading or trailing
        ' slashes in a path are ignored.
        Assert.Equal("", cfg.Query("Port"))
        Assert.Equal("1433", cfg.Query("/servers/alpha/port/"))
    End Sub

    <Fact>
    Public Sub QuerySubConfFollowsPathsAndGivesNothingForMissingNodes()
        Dim alpha As Config = cfg.QuerySubConf("/Servers/Alpha/")
        Assert.Equal("1433", alpha.Query("port"))
        Assert.Equal("alpha.local", alpha.Query("Host"))
        Assert.Equal("2000", cfg.QuerySubConf("servers/beta").Query("Port"))
        ' For any missing node QuerySubConf gives Nothing, unlike Query, which gives an empty
        ' string.
        Assert.Null(cfg.QuerySubConf("Servers/Alpha/Beta"))
        Assert.Null(cfg.QuerySubConf("Servers/Gamma"))
        Assert.Null(cfg.QuerySubConf("Nope/Alpha"))
        Assert.Null(cfg.QuerySubConf("Hidden"))
        Assert.NotNull(cfg.QuerySubConf("List/after-blank"))
    End Sub

    <Fact>
    Public Sub QuerySubConfsListsEachChildNode()
        Dim subs As ArrayList = cfg.QuerySubConfs("/Servers/")
        ' Each child Config carries its node's name in Name.
        Assert.Equal({"Alpha", "Beta"}, subs.Cast(Of Config).Select(Function(c) c.Name))
        Assert.Equal("2000", CType(subs(1), Config).Query("Port"))
    End Sub

    <Fact>
    Public Sub ListsAreTrimmedFlattenedAndEndAtTopLevelOrBlankLines()
        Assert.Equal({"ann", "bob"}, cfg.QueryList("/Servers/Alpha/Users").Cast(Of String))
        ' Nested list items are flattened into one list.
        Assert.Equal({"one", "nested", "two"}, cfg.GetList("list").Cast(Of String))
        ' A missing list gives an empty list, not Nothing.
        Assert.Empty(cfg.GetList("absent"))
    End Sub
End Class
