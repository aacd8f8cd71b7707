' Gives each test a fresh temp folder, removed afterwards.
Public MustInherit Class TempFolderTests
    Implements IDisposable
    ''' <summary>
    ''' A GUID in N form gives each test a unique folder name under the temp path. The field
    ''' initializer runs before the constructor creates the folder.
    ''' </summary>
    Protected ReadOnly Tmp As New Folder(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N")))

    Public Sub New()
        Tmp.Create()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes recursively, so every file and subfolder the test wrote goes too.
        IO.Directory.Delete(Tmp.ToDirectoryInfo.FullName, True)
    End Sub

    Protected Function Touch(ByVal dir As Folder, ByVal name As String, ByVal text As String) As Utility.File
        ' The folder is created first, so Touch also works on a folder that is not yet on disk.
        dir.Create(True)
        Dim f As Utility.File = dir.NewFile(name)
        f.Contents = text
        ' Save writes the held Contents to disk. The tests that never call Save work only on the
        ' contents held in memory.
        f.Save()
        Return f
    End Function
End Class

' FileSystemObject(s), File and Folder rules.
Public Class RulesFileTests
    Inherits TempFolderTests

    <Fact>
    Public Sub FolderPathsEndWithABackslashAndSplitIntoElements()
        Dim f As Utility.File = Tmp.NewFile("a.txt")
        Dim sep As Char = IO.Path.DirectorySeparatorChar
        ' A folder's FullName ends with a backslash whatever the platform separator is, while a
        ' file's path uses the platform separator before its name.
        Assert.EndsWith("\", Tmp.FullName)
        Assert.EndsWith(sep & "a.txt", f.FullName)
        Assert.Equal(Tmp.Elements.Concat({"a.txt"}), f.Elements)
        Assert.Equal(Tmp.Name, Tmp.Elements.Last)
        Assert.Equal(Tmp.FullNameWithoutRoot & "a.txt", f.FullNameWithoutRoot)
        Assert.EndsWith(sep & Tmp.Name & sep, Tmp.FullNameWithoutRoot)
        ' The root's path without its root is empty.
        Assert.Equal("", Tmp.Root.FullNameWithoutRoot)
    End Sub

    <Fact>
    Public Sub IsUnderAndRemoveCompareWholeFolderNamesIgnoringCase()
        Dim a As Folder = Tmp.NewSubFolder("a"), ab As Folder = Tmp.NewSubFolder("ab")
        Dim upper As Folder = Tmp.NewSubFolder("A")
        ' Names are compared ignoring case, so a folder counts as under its own upper-case
        ' spelling, and removing that spelling leaves an empty string.
        Assert.True(a.IsUnder(upper))
        ' Whole names are compared, so ab is not under a even though ab's path starts with a's,
        ' and Remove gives back ab's full name unchanged.
        Assert.False(ab.IsUnder(a))
        Assert.Equal("", a.Remove(upper))
        Assert.Equal(ab.FullName, ab.Remove(a))
    End Sub

    <Fact>
    Public Sub EqualsIgnoresCaseButTellsFilesFromFolders()
        Dim path As String = IO.Path.Combine(Tmp.FullName, "Name")
        Assert.True(New Utility.File(path).Equals(New Utility.File(path.ToUpper)))
        ' A File and a Folder with the same path are not equal.
        Assert.False(New Utility.File(path).Equals(New Folder(path)))
    End Sub

    <Fact>
    Public Sub CollectionsUniteAddAndRemoveByPath()
        Dim a As Utility.File = Tmp.NewFile("a.txt"), aUpper As Utility.File = Tmp.NewFile("A.TXT"), b As Utility.File = Tmp.NewFile("b.txt")
        Dim left As New FileSystemObjects(a, a, b)
        ' Or drops repeats by path ignoring case: a, a, b united with A.TXT and Tmp gives a, b,
        ' Tmp, keeping the first spelling of a.
        Dim union As FileSystemObjects = left Or New FileSystemObjects(aUpper, Tmp)
        Assert.Equal({a, b, CType(Tmp, FileSystemObject)}, union.Cast(Of FileSystemObject))
        ' + appends without dropping repeats, so both copies of a and the upper-case one stay.
        Assert.Equal({a, a, b, aUpper}, (left + New FileSystemObjects(aUpper)).Cast(Of FileSystemObject))
        Assert.Equal({a, b}, (a + b).Cast(Of FileSystemObject))
        ' Remove matches by path ignoring case and takes out both copies of a.
        left.Remove(aUpper)
        Assert.Equal({b}, left.Cast(Of FileSystemObject))
    End Sub

    <Fact>
    Public Sub CollectionLengthSumsFilesAndExistsNeedsAll()
        Dim fsos As New FileSystemObjects(Touch(Tmp, "a", "abc"), Touch(Tmp, "b", "defgh"))
        ' Length sums the file sizes: 3 + 5 = 8 bytes.
        Assert.Equal(8L, fsos.Length)
        Assert.True(fsos.Exists)
        fsos.Add(Tmp.NewFile("missing"))
        Assert.False(fsos.Exists)
        ' Length(True) still gives 8 with the missing file listed, and the folder's Length sums
        ' the same two files.
        Assert.Equal(8L, fsos.Length(True))
        Assert.Equal(8L, Tmp.Length)
    End Sub

    <Fact>
    Public Sub ContentsSaveAndLoad()
        Touch(Tmp, "c.txt", "line 1" & vbCrLf & "line 2")
        Dim f As New Utility.File(Tmp.NewFile("c.txt"))
        Assert.Equal("line 1" & vbCrLf & "line 2", f.Contents)
        Assert.Equal({"line 1", "line 2"}, f.Lines.Cast(Of String))
    End Sub

    <Fact>
    Public Sub EncryptThenDecryptGivesTheContentsBack()
        Dim f As Utility.File = Tmp.NewFile("e.bin")
        f.Contents = "secret contents"
        f.SOSEncrypt("8charKey")
        ' The 15-character text encrypts to 16 bytes with the 8-character key.
        Assert.Equal(16, f.BinaryContents.Length)
        Assert.NotEqual("secret contents", f.Contents)
        f.SOSDecrypt("8charKey")
        Assert.Equal("secret contents", f.Contents)
    End Sub

    <Fact>
    Public Sub CompressThenDecompressGivesTheContentsBackOnce()
        Dim f As Utility.File = Tmp.NewFile("z.bin")
        Dim text As String = New String("x"c, 1000)
        f.Contents = text
        f.EnsureCompressed()
        Dim packed As Byte() = f.BinaryContents
        ' The packed bytes must start with these two header bytes and be shorter than the 1000
        ' input characters.
        Assert.Equal({&H1F, &H8B}, packed.Take(2).Select(Function(x) CInt(x)))
        Assert.True(packed.Length < 1000)
        f.EnsureCompressed()
        ' A second EnsureCompressed leaves the same array, so data is never packed twice.
        ' Likewise, EnsureDecompressed on data that is already plain leaves the text as it was.
        Assert.Same(packed, f.BinaryContents)
        f.EnsureDecompressed()
        Assert.Equal(text, f.Contents)
        f.EnsureDecompressed()
        Assert.Equal(text, f.Contents)
    End Sub

    <Fact>
    Public Sub ExtensionSetterReplacesOnlyTheLastExtension()
        Dim f As Utility.File = Tmp.NewFile("report.old.txt")
        ' Only the part after the last dot is the extension, and it is given without the dot.
        Assert.Equal("txt", f.Extension)
        Assert.Equal("report.old", f.NameWithoutExtension)
        f.Extension = "log"
        Assert.Equal(Tmp.NewFile("report.old.log").FullName, f.FullName)
        ' A name with no dot has an empty extension.
        Assert.Equal("", Tmp.NewFile("README").Extension)
    End Sub

    <Fact>
    Public Sub FolderCopyWithPatternCopiesMatchingFilesOnlyAndReportsEach()
        Dim src As Folder = Tmp.NewSubFolder("src"), dst As Folder = Tmp.NewSubFolder("dst")
        Touch(src, "a.TXT", "1") : Touch(src, "b.txt", "2") : Touch(src, "c.log", "3")
        Touch(src.NewSubFolder("sub.txt"), "d.txt", "4")
        dst.Create()
        Dim copied As New List(Of String)
        AddHandler src.AfterCopy, Sub(s As FileSystemObject, d As FileSystemObject) copied.Add(s.Name & ">" & d.Name)
        ' The pattern matches ignoring case, so a.TXT is copied and c.log is not. The folder named
        ' sub.txt is copied too. AfterCopy is raised for the files, including d.txt inside that
        ' folder, but not for the folder itself.
        src.CopyTo(dst, False, False, "*.txt")
        Assert.Equal({"a.TXT", "b.txt", "sub.txt"}, dst.FileSystemObjects.Cast(Of FileSystemObject).Select(Function(x) x.Name).OrderBy(Function(n) n, StringComparer.Ordinal))
        Assert.Equal({"a.TXT>a.TXT", "b.txt>b.txt", "d.txt>d.txt"}, copied.OrderBy(Function(n) n, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub RootSetterRebasesAFileAsAFile()
        Dim f As Utility.File = Tmp.NewSubFolder("a").NewFile("b.txt")
        Dim other As Folder = Tmp.NewSubFolder("other")
        f.Root = other
        Assert.Equal("b.txt", f.Name)
        ' Setting Root keeps the path below the old root and puts it under the new one, so the
        ' parent becomes other, then Tmp's path without its root, then a.
        Assert.True(f.Parent.Equals(other.NewSubFolder(Tmp.FullNameWithoutRoot, "a")))
    End Sub

    <Fact>
    Public Sub DeleteTakesAPathListedTwice()
        Dim a As Utility.File = Touch(Tmp, "a.txt", "a")
        Dim fsos As New FileSystemObjects(a, a, Touch(Tmp, "b.txt", "b"))
        ' The same file listed twice is deleted without failing, and the collection is empty
        ' afterwards.
        fsos.Delete()
        Assert.Equal(0, fsos.Count)
        Assert.Equal(0, Tmp.FileSystemObjects.Count)
    End Sub

    <Fact>
    Public Sub RecursiveContainsFindsANameInTwoSubfolders()
        Touch(Tmp.NewSubFolder("x"), "same.txt", "1") : Touch(Tmp.NewSubFolder("y"), "same.txt", "2")
        Assert.True(Tmp.Contains("same.txt", True))
        ' Without True only the folder itself is searched, and the name is not there.
        Assert.False(Tmp.Contains("same.txt"))
    End Sub

    <Fact>
    Public Sub AppendLineKeepsTheBytesAlreadyHeld()
        Dim f As Utility.File = Tmp.NewFile("u.txt")
        Dim held As Byte() = Text.Encoding.UTF8.GetBytes("caf" & ChrW(&HE9) & vbCrLf)
        f.BinaryContents = held
        f.AppendLine("next")
        ' The bytes already held are kept unchanged and the new line is added after them with
        ' CRLF. For this text, ASCII and UTF-8 give the same bytes.
        Assert.Equal(held.Concat(Text.Encoding.ASCII.GetBytes("next" & vbCrLf)), f.BinaryContents)
    End Sub

    <Fact>
    Public Sub DecryptFileWritesThePlainTextAndClosesBothFilesAlsoOnAWrongKey()
        Dim plain As Utility.File = Tmp.NewFile("plain.txt"), enc As Utility.File = Tmp.NewFile("enc.bin"), out As Utility.File = Tmp.NewFile("out.txt")
        plain.Contents = "secret contents"
        plain.EncryptToFile(enc, "8charKey")
        Utility.File.DecryptFile(enc, out, "8charKey")
        Assert.Equal("secret contents", IO.File.ReadAllText(out.FullName))
        Assert.ThrowsAny(Of Security.Cryptography.CryptographicException)(Sub() Utility.File.DecryptFile(enc, out, "wrongKey"))
        For Each f As Utility.File In {enc, out}
            ' Opening each file with FileShare.None succeeds only if DecryptFile closed both
            ' files, including after the call with the wrong key.
            Using New IO.FileStream(f.FullName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            End Using
        Next
    End Sub
End Class
