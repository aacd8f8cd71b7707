Imports BELVONO.MMUpdateFix

''' <summary>
''' One test a job, through frmMain.Run and the classes it calls, against the SQL Server stand-in.
''' </summary>
<Collection("Database")>
Public Class JobTests
    ''' <summary>
    ''' xUnit injects this shared fixture for the Database collection. The tests use its SA instance
    ''' and its Data folder.
    ''' </summary>
    Private ReadOnly mserver As StandInFixture

    Public Sub New(ByVal server As StandInFixture)
        mserver = server
        ' xUnit builds a new JobTests for each test, so Reset runs before every test. The tests
        ' below rely on no revision catalog existing at their start.
        server.Reset()
    End Sub

    ''' <summary>
    ''' Runs the whole job through the form and returns the text the form wrote to its txtOut
    ''' control. Using disposes the form only after that text has been read.
    ''' </summary>
    Private Function RunWindow() As String
        Using f As New frmMain
            f.Run()
            Return f.Controls("txtOut").Text
        End Using
    End Function

    <Fact>
    Public Sub NoHomeCatalogWhenNoInstanceIsServed()
        Dim inst As Instance = mserver.SA
        inst.StopService()
        Try
            ' With the service stopped the main catalog cannot be reached, so Run reports it as
            ' not found. Finally restarts the service so the tests that follow can still reach it.
            Assert.Contains("Catalog 'SOSHOME2013' was not found on this computer. ", RunWindow())
        Finally
            inst.StartService()
        End Try
    End Sub

    <Fact>
    Public Sub NoRevisionCatalogYetCreatesMMUpdate0()
        ' After Reset no revision catalog exists, so this first run must create the one with
        ' ordinal 0.
        Dim out As String = RunWindow()
        Assert.Contains("Did not find MMUpdate catalog. Adding...", out)
        Assert.Contains("Added MMUpdate catalog to database: MMUPDATE0", out)
        Assert.Contains("The database has bee corrected.", out)
        Dim cat As RevisionCatalog = RevisionCatalogs.GetHighestRevisionCatalog()
        Assert.Equal("MMUPDATE0", cat.Name)
        Assert.True(cat.SOSUser.HasValidRoles)
        Assert.Equal(RecoveryModel.Simple, cat.RecoveryModel)
        Assert.NotNull(cat.Tables(RevisionCatalog.CONTENTS_TABLE_NAME))
    End Sub

    <Fact>
    Public Sub ExistingRevisionCatalogIsListedAndNothingCreated()
        ' The first run creates MMUPDATE0, so the second run only finds and lists it.
        RunWindow()
        Dim out As String = RunWindow()
        Assert.Contains("No need to add MMUpdate catalog. The following catalog(s) were found:" & vbCrLf & vbTab & "[(local)\SOSHOME80].MMUPDATE0", out)
        Assert.DoesNotContain("Adding", out)
        ' Exactly one catalog after two runs shows that the second run created none.
        Assert.Equal(1, RevisionCatalogs.All(True).Count)
    End Sub

    Private Function Shell(ByVal command As String) As String
        ' The command is wrapped in single quotes for sh -c, so it must not contain a single quote
        ' itself. Only standard output is redirected, and it is read to the end and trimmed.
        Dim psi As New ProcessStartInfo("/bin/sh", "-c '" & command & "'") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            Return p.StandardOutput.ReadToEnd.Trim
        End Using
    End Function

    <Fact>
    Public Sub FilesLeftOnDiskAreAttachedAgain()
        RunWindow()
        ' Detaching takes the catalog off the server but leaves its files in the Data folder, and
        ' the next run must find those files and attach them again.
        RevisionCatalogs.GetHighestRevisionCatalog().Detach()
        Assert.Equal(0, RevisionCatalogs.All(True).Count)
        ' The glob matches two files, both stripped of every permission. The later stat check
        ' expects 600 on each, so the run itself must set the owner's rights again before
        ' attaching.
        Shell("chmod 000 " & mserver.Data & "/MMUPDATE0*")
        Dim out As String = RunWindow()
        Assert.Contains("Added MMUpdate catalog to database: MMUPDATE0", out)
        Dim cat As RevisionCatalog = RevisionCatalogs.GetHighestRevisionCatalog()
        Assert.True(cat.IsAttached)
        Assert.NotNull(cat.Tables(RevisionCatalog.CONTENTS_TABLE_NAME))
        ' cacls gave the files to the service's account, the stand-in's user, and to no one else.
        Assert.Equal("600" & vbLf & "600", Shell("stat -c %a " & mserver.Data & "/MMUPDATE0*"))
    End Sub

    <Fact>
    Public Sub CallerAnswersRequestSAPassword()
        ' The handler reads cancel at each raise, so flipping it between calls changes the answer
        ' without registering the handler again. raised counts the calls.
        Dim raised As Integer = 0
        Dim cancel As Boolean = True
        Dim handler As RevisionCatalog.RequestSAPasswordEventHandler =
            Sub(sender, req)
                raised += 1
                req.Cancel = cancel
                req.Value = "SosAdm80"
            End Sub
        ' The event is raised on the class, not on an object, so the handler is removed in Finally
        ' or it would stay attached for later tests.
        AddHandler RevisionCatalog.RequestSAPassword, handler
        Try
            RevisionCatalogs.All(True)
            ' A wrong SA password on the main catalog's instance makes the lookup ask the handler.
            ' The first answer cancels, which must surface as CancelException after exactly one
            ' raise.
            Catalog.GetMainCatalog.Instance.SAPassword = "wrong"
            Assert.Throws(Of CancelException)(Function() RevisionCatalogs.GetHighestRevisionCatalog(True))
            Assert.Equal(1, raised)
            cancel = False
            ' With cancel off, the lookup uses the handler's password and succeeds, raising the
            ' event a second time.
            Assert.Equal("MMUPDATE0", RevisionCatalogs.GetHighestRevisionCatalog(True).Name)
            Assert.Equal(2, raised)
        Finally
            RemoveHandler RevisionCatalog.RequestSAPassword, handler
        End Try
    End Sub

    <Fact>
    Public Sub NextOrdinalWhenTheHighestIsNearlyFull()
        Dim cat0 As RevisionCatalog = RevisionCatalogs.GetHighestRevisionCatalog(True)
        Assert.Equal("MMUPDATE0", RevisionCatalog.EnsureDatabaseIsCorrect().Name)
        Using fs As New FileStream(cat0.MDF.FullName, FileMode.Open)
            ' 9.5 GB is 9.5 × 1073741824 = 10200547328 bytes. Growing the MDF file to that size
            ' makes the next EnsureDatabaseIsCorrect add the catalog with the next ordinal.
            fs.SetLength(New ByteSize("9.5 GB").Bytes)
        End Using
        RevisionCatalogs.All(True)
        Assert.Equal("MMUPDATE1", RevisionCatalog.EnsureDatabaseIsCorrect().Name)
        Assert.Equal(2, RevisionCatalogs.All.Count)
    End Sub
End Class
