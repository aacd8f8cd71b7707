''' <summary>
''' Exercises copy jobs that are built either through a CopyJobs collection or alone. Add takes a
''' source and an optional destination, and without a destination the job uses the collection's
''' Destination folder. The collection gathers its jobs' broken rules: a missing source, an existing
''' destination without Overwrite, and one destination file claimed by two jobs. Run copies each job
''' and sums the bytes in BytesCopied. Each test works in a fresh temp folder that TempFolderTests
''' creates in its constructor and deletes on dispose.
''' </summary>
Public Class RulesCopyJobTests
    Inherits TempFolderTests

    <Fact>
    Public Sub MissingSourceAndExistingDestinationWithoutOverwriteBreakRules()
        Dim dst As Folder = Tmp.NewSubFolder("dst")
        Dim jobs As New CopyJobs With {.Destination = dst}
        Dim missing As CopyJob = jobs.Add(Tmp.NewFile("missing.txt"))
        ' A job added without a destination takes the collection's Destination object itself.
        Assert.Same(dst, missing.Destination)
        Dim onExisting As CopyJob = jobs.Add(Touch(Tmp, "a.txt", "a"), Touch(dst, "a.txt", "old"))
        Assert.Equal({"Source doesn't exist so it can't be copied: " & Tmp.NewFile("missing.txt").FullName,
                      "Destination file already exist and cannot be overwritten: " & dst.NewFile("a.txt").FullName}, jobs.BrokenRules.Cast(Of String))
        ' Overwrite set on the collection reaches jobs that were already added, so the job onto
        ' the existing file becomes valid while the missing source still breaks the collection.
        jobs.Overwrite = True
        Assert.True(onExisting.IsValid)
        Assert.False(jobs.IsValid)
    End Sub

    <Fact>
    Public Sub OneDestinationFileForTwoJobsBreaksARuleButASharedFolderDoesNot()
        Dim dst As Folder = Tmp.NewSubFolder("dst")
        Dim jobs As New CopyJobs With {.Destination = dst}
        jobs.Add(Touch(Tmp, "a.txt", "a"))
        jobs.Add(Touch(Tmp, "b.txt", "b"))
        Assert.True(jobs.IsValid)
        jobs.Add(Tmp.NewFile("a.txt"), dst.NewFile("x.txt"))
        ' Destinations are compared ignoring case, so x.txt and X.TXT count as one file. The two
        ' earlier jobs sharing only the dst folder break no rule.
        jobs.Add(Tmp.NewFile("b.txt"), dst.NewFile("X.TXT"))
        Assert.Equal({"The same destination file belongs to multiple CopyJobs: " & dst.NewFile("X.TXT").FullName}, jobs.BrokenRules.Cast(Of String))
    End Sub

    <Fact>
    Public Sub RunCopiesEachJobAndCountsTheBytes()
        Dim src As Folder = Tmp.NewSubFolder("src"), dst As Folder = Tmp.NewSubFolder("out", "deep")
        Dim jobs As New CopyJobs With {.Destination = dst}
        jobs.Add(Touch(Tmp, "a.txt", "abc"))
        Touch(src, "c.log", "1234") : Touch(src, "d.txt", "12345")
        ' A folder source with SourcePattern copies only the files that match, ignoring case, so
        ' c.log is copied and d.txt is not.
        jobs.Add(src).SourcePattern = "*.LOG"
        jobs.Add(Tmp.NewFile("a.txt"), Tmp.NewSubFolder("other").NewFile("renamed.txt"))
        jobs.Run()
        Assert.Equal({"a.txt", "c.log"}, dst.FileSystemObjects.Cast(Of FileSystemObject).Select(Function(x) x.Name).OrderBy(Function(n) n))
        Assert.Equal("abc", New Utility.File(Tmp.NewSubFolder("other").NewFile("renamed.txt")).Contents)
        ' BytesCopied sums every copied file: a.txt 3 + c.log 4 + renamed.txt 3 = 10.
        Assert.Equal(10L, jobs.BytesCopied)
    End Sub

    <Fact>
    Public Sub RunCopiesIntoTheDestinationGivenAtConstruction()
        Dim dst As Folder = Tmp.NewSubFolder("dst")
        Dim jobs As New CopyJobs(dst)
        jobs.Add(Touch(Tmp, "a.txt", "abc"))
        jobs.Run()
        Assert.Equal("abc", New Utility.File(dst.NewFile("a.txt")).Contents)
    End Sub

    <Fact>
    Public Sub AJobOutsideACollectionRunsWithItsOwnOverwrite()
        ' Overwrite set on the lone job lets it replace b.txt. TestSize is turned off for it.
        Dim job As New CopyJob(Touch(Tmp, "a.txt", "new"), Touch(Tmp, "b.txt", "old")) With {.Overwrite = True, .TestSize = False}
        Assert.True(job.IsValid)
        job.Run()
        Assert.Equal("new", New Utility.File(Tmp.NewFile("b.txt")).Contents)
    End Sub
End Class
