Imports System.IO
Imports System.Windows.Forms
Imports System.Collections.Generic

Namespace Utility
    Public Class Folder : Inherits FileSystemObject

        ' Maximum path length
        Public Const MAX_PATH As Integer = 260

#Region " Properties and constructors "

        Public Sub New(ByVal path As String)
            Me.New(New DirectoryInfo(path))
        End Sub

        Public Sub New(ByVal dir As DirectoryInfo)
            MyBase.New(dir)
        End Sub

        Public Overloads Sub Create(ByVal parents As Boolean)
            If parents Then
                ' Each object that ToFileSystemObjects yields is cast to Folder for the loop and
                ' created in turn.
                For Each dir As Folder In Me.ToFileSystemObjects
                    dir.Create()
                Next
            Else
                Me.Create()
            End If
        End Sub

        Public Overrides ReadOnly Property IsEmpty() As Boolean?
            Get
                If Not Me.Exists Then Return Nothing
                ' Counts top-level files and subfolders, so a folder that holds only empty
                ' subfolders is not empty.
                Return Me.FileSystemObjects.Count = 0
            End Get
        End Property

        Public Shared ReadOnly Property Current() As Folder
            Get
                ' Reads the process's current directory at the time of each access.
                Return New Folder(My.Computer.FileSystem.CurrentDirectory)
            End Get
        End Property

#End Region

#Region " Deleting all the files in a folder also "

        Public Overloads Sub Delete(ByVal recursive As Boolean)
            Dim attempts As Integer = 0

            ' Allows up to three attempts, numbered 0, 1 and 2, with no pause between them.
            While attempts <= 2
                Try
                    Me.ToDirectoryInfo.Delete(recursive)
                    Return
                Catch exIO As IOException
                    ' Retries only when the message matches this exact English text. Any other
                    ' IOException, or a third failure, is rethrown at once.
                    If exIO.Message <> "The directory is not empty." OrElse attempts = 2 Then Throw exIO
                End Try
                Debug.WriteLine( _
                    "Folder delete failed on attempt " & attempts & _
                    "; recursive=" & recursive)
                attempts += 1
            End While
        End Sub

#End Region

#Region " Contains "

        Public Overloads Function Contains(ByVal file As String) As Boolean
            Return Me.Contains(file, False)
        End Function

        Public Overloads Function Contains(ByVal file As String, ByVal recursive As Boolean) As Boolean
            Dim so As SearchOption = _
                If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
            ' The argument is a wildcard search pattern such as "*.txt", and only files are
            ' matched, never folders.
            Return Me.ToDirectoryInfo.GetFiles(file, so).Length > 0
        End Function

#End Region

#Region " CopyTo "

        ''' <summary>
        ''' Re-raises each child's AfterCopy as this folder's own event. Because nested folders
        ''' forward their files the same way, a listener on the top folder sees every file copied at
        ''' any depth.
        ''' </summary>
        Private Sub File_AfterCopy(ByVal src As File, ByVal dst As FileSystemObject)
            Me.RaiseAfterCopy(src, dst)
        End Sub

        Public Overrides Sub CopyTo(ByVal dst As FileSystemObject)
            Me.CopyTo(dst, False)
        End Sub

        Public Overrides Sub CopyTo(ByVal dst As FileSystemObject, ByVal overwrite As Boolean)
            Me.CopyTo(dst, overwrite, False)
        End Sub

        ''' <summary>Copy this folder to the destination folder</summary>
        ''' <param name="overwrite">Overwrite any existing files and folders</param>
        Public Overloads Sub CopyTo( _
            ByVal dst As FileSystemObject, _
            ByVal overwrite As Boolean, _
            ByVal testLength As Boolean)
            Me.CopyTo(dst, overwrite, testLength, Nothing)
        End Sub

        Public Overloads Sub CopyTo( _
            ByVal dst As FileSystemObject, _
            ByVal overwrite As Boolean, _
            ByVal testLength As Boolean, _
            ByVal pattern As String)

            ' If the destination is already a folder, this works out nicely.
            If pattern Is Nothing Then
                ' Without a pattern, copying C:\a into D:\b creates and fills D:\b\a. With a
                ' pattern, matching entries go straight into dst, which is not created and must
                ' already exist.
                dst = dst.ToFolder.NewSubFolder(Me.Name)
                dst.Create()
            End If

            For Each fso As FileSystemObject In Me.FileSystemObjects
                ' The pattern filters only top-level entries. A matching subfolder is copied
                ' through the three-argument overload with no pattern, so all of its contents are
                ' copied.
                If pattern IsNot Nothing AndAlso Not fso.Name.CiLike(pattern) Then Continue For
                AddHandler fso.AfterCopy, AddressOf File_AfterCopy
                If fso.IsFile Then
                    ' Passing the folder lets File.CopyTo put the file under its own name.
                    fso.ToFile.CopyTo(dst, overwrite, testLength)
                ElseIf fso.IsFolder Then
                    If Not overwrite AndAlso dst.ToFolder.NewSubFolder(fso.Name).Exists(False) Then
                        Throw New IO.IOException( _
                            "Won't overwrite. Folder already exists: " & dst.FullName)
                    Else
                        fso.ToFolder.CopyTo(dst, overwrite, testLength)
                    End If
                End If
            Next
        End Sub

#End Region

#Region " Listing all filesystemobjects, files and folders in a folder recursively "

        Public ReadOnly Property FileSystemObjects() As FileSystemObjects
            Get
                ' Lists the folder again on each access; nothing is cached.
                Return Me.GetFileSystemObjects()
            End Get
        End Property

        Public Overloads Function GetFileSystemObjects() As FileSystemObjects
            Return Me.GetFileSystemObjects("*", False, Nothing)
        End Function
        Public Overloads Function GetFileSystemObjects(ByVal pattern As String) As FileSystemObjects
            Return Me.GetFileSystemObjects(pattern, False, Nothing)
        End Function
        Public Overloads Function GetFileSystemObjects(ByVal recursive As Boolean) As FileSystemObjects
            Return Me.GetFileSystemObjects("*", recursive, Nothing)
        End Function
        Public Overloads Function GetFileSystemObjects(ByVal pattern As String, ByVal recursive As Boolean, ByVal typ As Type) As FileSystemObjects
            Dim fsos As New FileSystemObjects()
            ' File and Folder are mapped to FileInfo and DirectoryInfo so they can be compared
            ' with the runtime type of each listed entry.
            If typ Is GetType(Folder) Then typ = GetType(DirectoryInfo)
            If typ Is GetType(File) Then typ = GetType(FileInfo)
            ' Recursive listing covers every level of subfolders.
            Dim so As SearchOption = If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
            Dim a As FileSystemInfo() = Me.ToDirectoryInfo.GetFileSystemInfos(pattern, so)

            For i As Integer = 0 To a.Length - 1
                Dim fsi As FileSystemInfo = a(i)
                ' Compares exact types: Nothing keeps every entry, and any type other than the
                ' four handled above keeps none.
                If typ IsNot Nothing AndAlso fsi.GetType IsNot typ Then Continue For
                fsos.Add(fsi)
            Next
            Return fsos
        End Function

        Public ReadOnly Property Files() As FileSystemObjects
            Get
                ' Calls the check-first GetFiles, so reading this property on a missing folder
                ' throws IOException.
                Return Me.GetFiles
            End Get
        End Property
        Public ReadOnly Property Folders() As FileSystemObjects
            Get
                Return Me.GetFolders
            End Get
        End Property

#Region " Getting Folders "
        Public Function GetFolders() As FileSystemObjects
            Return Me.GetFolders("*", False)
        End Function
        Public Function GetFolders(ByVal pattern As String) As FileSystemObjects
            Return Me.GetFolders(pattern, False)
        End Function
        Public Function GetFolders(ByVal recursive As Boolean) As FileSystemObjects
            Return Me.GetFolders("*", recursive)
        End Function
        Public Function GetFolders(ByVal pattern As String, ByVal recursive As Boolean) As FileSystemObjects
            Return Me.GetFileSystemObjects(pattern, recursive, GetType(Folder))
        End Function

        Public Function GetFolder(ByVal pattern As String) As Folder
            Dim folders As FileSystemObjects = Me.GetFolders(pattern)
            ' Zero matches give Nothing and exactly one is returned; "bin*" matching both "bin"
            ' and "binary" throws.
            If folders.Count = 0 Then Return Nothing
            If folders.Count > 1 Then Throw New IOException( _
                "Pattern matches more than one folder: " & pattern)
            Return DirectCast(folders.Item(0), Folder)
        End Function

#End Region

#Region " Getting Files "
        Public Function GetFile(ByVal pattern As String) As File
            Dim files As FileSystemObjects = Me.GetFiles(pattern)
            ' Follows the same rule as GetFolder: zero matches give Nothing and more than one
            ' throws.
            If files.Count = 0 Then Return Nothing
            If files.Count > 1 Then Throw New IOException( _
                "Pattern matches more than one file: " & pattern)
            Return DirectCast(files.Item(0), File)
        End Function

        Public Function GetFiles() As FileSystemObjects
            ' Only this overload checks first; the others let DirectoryInfo throw
            ' DirectoryNotFoundException.
            If Not Me.Exists(True) Then Throw New IOException( _
                "Can't get files in folder because it doesn't exist: " & Me.FullName)

            Dim files As FileSystemObjects
            files = New FileSystemObjects

            For Each fsi As FileSystemInfo In Me.ToDirectoryInfo.GetFiles()
                files.Add(fsi)
            Next
            Return files
        End Function
        Public Function GetFiles(ByVal recursive As Boolean) As FileSystemObjects
            Return Me.GetFiles("*", recursive)
        End Function
        Public Function GetFiles(ByVal pattern As String) As FileSystemObjects
            Return Me.GetFiles(pattern, False)
        End Function
        Public Function GetFiles(ByVal pattern As String, ByVal recursive As Boolean) As FileSystemObjects
            Return Me.GetFileSystemObjects(pattern, recursive, GetType(File))
        End Function
#End Region

#End Region

#Region " Creation of subpaths "

        Public Function NewSubFolder(ByVal subPath As String) As Folder
            ' Trims backslashes so Path.Combine never sees a rooted second part, which would
            ' discard FullName. For example, "\logs\" under C:\app gives C:\app\logs. Nothing is
            ' created on disk.
            subPath = subPath.Trim("\".ToCharArray)
            Return New Folder(Path.Combine(Me.FullName, subPath))
        End Function
        Public Function NewSubFolder(ByVal ParamArray subfolders() As String) As Folder
            Dim strPath As String = ""
            For Each sf As String In subfolders
                ' ("a", "b") joins to "a\b". An empty list gives "", which Path.Combine turns into
                ' this folder's own path.
                If strPath.Length > 0 Then strPath &= "\"
                strPath &= sf
            Next
            Return Me.NewSubFolder(strPath)
        End Function

        Public Function NewFile(ByVal subPath As String) As File
            ' Trimmed the same way as NewSubFolder; the file is not created.
            subPath = subPath.Trim("\".ToCharArray)
            Return New File(Path.Combine(Me.FullName, subPath))
        End Function
        Public Function NewExecutable(ByVal subPath As String) As ExecutableFile
            subPath = subPath.Trim("\".ToCharArray)
            Return New ExecutableFile(Path.Combine(Me.FullName, subPath))
        End Function


#End Region

#Region " Compress and Decompress NTFS-compressed folders "
        Public Sub NTFSDecompress()
            ' Runs Windows compact with /u to uncompress and /s to include subfolders, quoting the
            ' path so that spaces are kept.
            Shell.Exec("compact /u /s """ & Me.FullName & """")
        End Sub
#End Region

    End Class

End Namespace
