Imports BELVONO.MMUpdateFix

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a fresh data folder and registry of its own
''' for the database tests, loads the program's config as frmMain does, and stops the stand-in
''' after the tests.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath, "mmupdatefix-tests-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Data As String = Path.Combine(Home, "data")

    Public Sub New()
        Dim stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Home, "registry"))
        Environment.SetEnvironmentVariable("PATH", stubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        Singleton.GetInstance.Config = New Config(GetType(frmMain).Assembly, "BELVONO.MMUpdateFix.conf.txt")
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe") & """ """ & Data & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Dim server As Process = Process.Start(psi)
        Do
            Dim line As String = server.StandardOutput.ReadLine
            If line Is Nothing Then Throw New Exception("The SQL Server stand-in ended before it was ready")
            If line = "ready" Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Each test starts with no revision catalog on the instance, none of their files on disk, and
    ''' the sa password of the config.
    ''' </summary>
    Public Sub Reset()
        Catalog.GetMainCatalog.Instance.SAPassword = Nothing
        Dim master As Catalog = SA.Master
        For Each cat As Catalog In SA.Catalogs
            If cat.IsMMUpdate Then master.ExecuteNonQuery("drop database " & cat.Name)
        Next
        For Each f As String In Directory.GetFiles(Data, "MMUPDATE*")
            IO.File.Delete(f)
        Next
        RevisionCatalogs.All(True)
    End Sub

    ''' <summary>
    ''' The instance, running its SQL as sa.
    ''' </summary>
    Public ReadOnly Property SA() As Instance
        Get
            Dim i As New Instance("(local)\SOSHOME80")
            i.UserTypeForExecution = UserType.sa
            Return i
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.GetProcessById(CInt(IO.File.ReadAllText(Path.Combine(Data, "server.pid")))).Kill()
        Directory.Delete(Home, True)
    End Sub
End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class
