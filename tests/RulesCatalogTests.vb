' Instance and Catalog against the program's embedded config (instance SOSHOME80, catalog SOSHOME2013).
Public Class RulesCatalogTests
    ''' <summary>
    ''' xUnit builds a new test object for each test, so an SAPassword set in one test never reaches
    ''' another.
    ''' </summary>
    Private ReadOnly home As Instance

    Public Sub New()
        ' The config is set before home is built, because standard status, SA passwords and
        ' credentials below all come from it.
        Singleton.GetInstance.Config = New Config(GetType(frmMain).Assembly, "BELVONO.MMUpdateFix.conf.txt")
        home = New Instance("(local)\SOSHOME80")
    End Sub

    <Fact>
    Public Sub InstanceTextSplitsIntoServerAndName()
        Dim def As New Instance("MYSERVER")
        Assert.True(def.IsDefault)
        Assert.Equal("MYSERVER", def.Server)
        Assert.Null(def.Name)
        Assert.False(home.IsDefault)
        Assert.Equal("(local)", home.Server)
        Assert.Equal("SOSHOME80", home.Name)
        ' An empty server part before the backslash becomes (local).
        Assert.Equal("(local)", New Instance("\SOSHOME80").Server)
        ' More than one backslash makes the text fail to parse.
        Assert.Equal("Couldn't parse server\instance", Assert.Throws(Of Exception)(Function() New Instance("a\b\c")).Message)
    End Sub

    <Fact>
    Public Sub InstanceNamesInTheirStyles()
        Dim def As New Instance("MYSERVER")
        Assert.Equal("(local)\SOSHOME80", home.FullName)
        Assert.Equal("(local)\SOSHOME80", home.FriendlyName)
        Assert.Equal("MYSERVER", def.FullName)
        Assert.Equal("MYSERVER", def.FriendlyName)
        ' ToString and ToString("full") lower-case the text, while FullName and FriendlyName keep
        ' the case they were given.
        Assert.Equal("(local)\soshome80", home.ToString)
        Assert.Equal("(local)\soshome80", home.ToString("full"))
        Assert.Equal("myserver", def.ToString("full"))
        Assert.Throws(Of NotImplementedException)(Function() home.ToString("fancy"))
    End Sub

    <Fact>
    Public Sub OnlyNamedInstancesListedInTheConfigAreStandard()
        Assert.True(New Instance("(local)\soshome80").IsStandard)
        Assert.False(New Instance("(local)\OTHER").IsStandard)
        ' A default instance, which has no name part, is not standard even when its server text
        ' equals a listed instance name.
        Assert.False(New Instance("SOSHOME80").IsStandard)
    End Sub

    <Fact>
    Public Sub SAPasswordComesDecryptedFromTheConfigUnlessSet()
        Assert.Equal("SosAdm80", home.SAPassword)
        Assert.Null(New Instance("(local)\OTHER").SAPassword)
        ' A value set on the instance takes precedence over the one read from the config.
        home.SAPassword = "given"
        Assert.Equal("given", home.SAPassword)
    End Sub

    ''' <summary>
    ''' A name that fits none of the patterns, like master, gives an empty program and year -1.
    ''' </summary>
    <Theory>
    <InlineData("SOSHOME2013", "HOME", 2013)>
    <InlineData("sosSchool2008", "SCHOOL", 2008)>
    <InlineData("SOSSTUDENTSYNC2010", "STUDENT SYNC", 2010)>
    <InlineData("SOSTEACHERSYNC2011", "TEACHER SYNC", 2011)>
    <InlineData("master", "", -1)>
    Public Sub ProgramAndYearComeFromTheName(ByVal name As String, ByVal program As String, ByVal year As Integer)
        Dim cat As New Catalog(name, home)
        Assert.Equal(program, cat.Program)
        Assert.Equal(year, cat.Year)
    End Sub

    <Fact>
    Public Sub NameIsTrimmedUpperCaseAndClassifiesTheCatalog()
        ' Names are trimmed and upper-cased on construction.
        Assert.Equal("SOSHOME2013", New Catalog(" sosHome2013 ", home).Name)
        Assert.True(New Catalog("sosschool2008", home).IsSOS)
        Assert.False(New Catalog("mmupdate0", home).IsSOS)
        ' The _archive suffix marks an archive, and the same name without it is not one.
        Assert.True(New Catalog("soshome2013_archive", home).IsArchive)
        Assert.False(New Catalog("soshome2013", home).IsArchive)
        Assert.True(New Catalog("mmupdate3", home).IsMMUpdate)
        Assert.False(New Catalog("SOSHOME2013", home).IsMMUpdate)
    End Sub

    <Fact>
    Public Sub CatalogNamesInTheirStyles()
        Dim cat As New Catalog("soshome2013", home)
        Assert.Equal("SOSHOME2013", cat.ToString("simple"))
        Assert.Equal("[(local)\SOSHOME80].SOSHOME2013", cat.ToString("full"))
        ' For a default instance the full form has no brackets: the server and the catalog are
        ' joined by a dot.
        Assert.Equal("MYSERVER.MMUPDATE0", New Catalog("mmupdate0", New Instance("MYSERVER")).ToString("full"))
        ' Plain ToString gives the readable program and year form.
        Assert.Equal("SOS Home 2013", cat.ToString)
        Assert.Throws(Of NotImplementedException)(Function() cat.ToString("fancy"))
    End Sub

    <Fact>
    Public Sub ConnectionStringsCarryTheUserTypesCredentials()
        Dim cat As New Catalog("SOSHOME2013", home)
        Dim sa As SqlClient.SqlConnectionStringBuilder = cat.GetConnectionString(UserType.sa)
        Assert.Equal("sa", sa.UserID)
        Assert.Equal("SosAdm80", sa.Password)
        Assert.Equal("(local)\SOSHOME80", sa.DataSource)
        Assert.Equal("SOSHOME2013", sa.InitialCatalog)
        ' Pooling is off in these connection strings.
        Assert.False(sa.Pooling)
        ' The UserType.SOS user and password come from this catalog's entry in the config, not
        ' from the instance.
        Dim sos As SqlClient.SqlConnectionStringBuilder = cat.GetConnectionString(UserType.SOS)
        Assert.Equal("soshome", sos.UserID)
        Assert.Equal("Home2013", sos.Password)
        Dim def As New Catalog("mmupdate0", New Instance("MYSERVER") With {.SAPassword = "p"})
        ' The DataSource of a default instance is only its server name.
        Assert.Equal("MYSERVER", def.GetConnectionString(UserType.sa).DataSource)
    End Sub

    <Fact>
    Public Sub InstanceOutsideTheConfigHasNoSAPasswordUnlessAnSOSCatalogLendsOne()
        Dim other As New Instance("(local)\OTHER")
        ' For an instance that is not in the config and has no SAPassword set, asking for an sa
        ' connection string throws. The message names the catalog in its full form.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New Catalog("mmupdate0", other).GetConnectionString(UserType.sa))
        Assert.Equal("No sa password found for: (local)\OTHER.MMUPDATE0", ex.Message)
        ' An SOS catalog marked default=1 in the config lends its instance's config.
        Assert.Equal("SosAdm80", New Catalog("SOSHOME2013", other).GetConnectionString(UserType.sa).Password)
    End Sub
End Class
