' Wraps a file or folder path held in a System.IO FileSystemInfo so that callers can walk its
' ancestors, compare paths without regard to case, size it, delete it and copy it. Path work goes
' through ToFileSystemObjects, which builds the root-first chain of folders, and Elements, Root,
' FullNameWithoutRoot and FullNameStrip all rest on that chain. Folder sizes are cached in a
' per-instance field until a refresh is asked for. HelpfulCDRead is a separate retry helper: it
' calls a method by reflection and asks the user how to continue each time the call fails.
Option Strict On
Option Explicit On
Imports System.IO
Namespace Utility

Public MustInherit Class FileSystemObject
    Implements utility.ISizable
    Implements utility.ICopyable


    Event AfterCopy(ByVal src As FileSystemObject, ByVal dst As FileSystemObject) Implements ICopyable.AfterCopy
    Protected Sub RaiseAfterCopy(ByVal src As FileSystemObject, ByVal dst As FileSystemObject)
        RaiseEvent AfterCopy(src, dst)
    End Sub

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Passing Nothing as the owner makes the other overload use the first open form as the dialog
    ''' owner, so at least one form must be open.
    ''' </summary>
    Private Shared Function ShowCDProblemAdvice(ByVal attemptCount As Integer, ByVal ex As Exception) As Boolean
        Return ShowCDProblemAdvice(Nothing, attemptCount, ex)
    End Function
    ''' <summary>
    ''' Returns True when the caller should stop retrying. On attempt 1 the result is True only if
    ''' the user picks Cancel, and Retry gives False. Attempt 2 always returns True, and a Yes
    ''' answer also opens a help page. Any other count throws, so callers must not ask a third time.
    ''' </summary>
    Private Shared Function ShowCDProblemAdvice(ByVal owner As System.Windows.Forms.IWin32Window, ByVal attemptCount As Integer, ByVal ex As Exception) As Boolean
        Dim isFatal As Boolean = False
        Dim msg As String

        If owner Is Nothing Then
            owner = System.Windows.Forms.Application.OpenForms(0)
        End If

        msg = "Additional Info: " & ex.Message

        If attemptCount = 1 Then
            msg = "Curriculum installation has failed, please clean the cd with a soft cloth and try the installation again." & vbCrLf & vbCrLf & msg
            isFatal = System.Windows.Forms.MessageBox.Show(owner, msg, "Switched-On Schoolhouse::Error", MessageBoxButtons.RetryCancel, MessageBoxIcon.Error) = DialogResult.Cancel
        ElseIf attemptCount = 2 Then
            msg = "The CD may be bad. Click Yes to load a web page to help you resolve this issue." & vbCrLf & vbCrLf & msg
            If System.Windows.Forms.MessageBox.Show(owner, msg, "Switched-On Schoolhouse::Error", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.Yes Then
                System.Diagnostics.Process.Start("http://support.example/help/search?topic_id=436")
            End If
            isFatal = True
        Else
            Throw New ArgumentException("Invalid value: " & attemptCount.ToString, "attemptCount")
        End If
        Return isFatal
    End Function
    ''' <summary>
    ''' The overload is picked from the runtime types of the arguments, so every element of
    ''' parameters must be non-null and must match the declared parameter types exactly. When obj is
    ''' a String it names the type and is still passed as the target, which Invoke ignores for
    ''' Shared methods. Only failures thrown inside the invoked method are retried. With two
    ''' failures and a Retry answer in between, the second prompt ends the loop and raises an
    ''' IOException that carries the failure.
    ''' </summary>
    Public Shared Function HelpfulCDRead(ByVal obj As Object, ByVal strMethod As String, ByVal parameters As Object()) As Object
        Dim completed As Boolean = False
        Dim attemptCount As Integer = 0
        Dim m As Reflection.MethodInfo
        Dim result As Object = Nothing
        Dim t As Type
        Dim types(parameters.Length - 1) As Type

        If TypeOf obj Is String Then
            t = Type.GetType(CStr(obj))
        Else
            t = obj.GetType
        End If

        For i As Integer = 0 To parameters.Length - 1
            types(i) = parameters(i).GetType
        Next

        m = t.GetMethod(strMethod, types)

        Do Until completed = True
            Try
                result = m.Invoke(obj, parameters)
                completed = True
            Catch ex As Reflection.TargetInvocationException
                attemptCount += 1
                If ShowCDProblemAdvice(attemptCount, ex.InnerException) Then
                    Throw New IOException("Could not read media after " & attemptCount & " tries.", ex)
                End If
            End Try
        Loop

        Return result

    End Function

    Sub New(ByVal fsi As System.IO.FileSystemInfo)
        Me.mfsi = fsi
    End Sub

    ''' <summary>
    ''' Joins the two objects into a new two-item collection in lhs, rhs order.
    ''' </summary>
    Public Shared Operator +(ByVal lhs As FileSystemObject, ByVal rhs As FileSystemObject) As FileSystemObjects
        Return New FileSystemObjects(lhs, rhs)
    End Operator

    ''' <summary>
    ''' Takes over the other object's FileSystemInfo, so this object points at that path from now
    ''' on.
    ''' </summary>
    Protected Sub SetFso(ByVal fso As FileSystemObject)
        mfsi = fso.FileSystemInfo
    End Sub

    Public Property Uri() As System.Uri
        Get
            Return New System.Uri(FullName)
        End Get
        Set(ByVal value As System.Uri)
            Throw New NotImplementedException("Setting a FileSystemObject through a URI is not yet implemented.")
        End Set
    End Property
    ''' <summary>
    ''' Assigning FullName makes a new FileSystemInfo for the lowercased path, and the entry on disk
    ''' is not touched.
    ''' </summary>
    Sub MakeLowercase()
        FullName = FullName.ToLower
    End Sub
    Shared Function IsLocalUri(ByVal path As String) As Boolean
        Return path.ToLower.StartsWith("file://")
    End Function

    ''' <summary>
    ''' Index 0 of the root-first chain is the top-most folder. The setter rebuilds the same
    ''' relative path under the given folder, so setting Root to D:\ for C:\a\f.txt gives
    ''' D:\a\f.txt.
    ''' </summary>
    Property Root() As Folder
        Get
            Return CType(ToFileSystemObjects.Item(0), Folder)
        End Get
        Set(ByVal value As Folder)
            FullName = If(IsFolder, value.NewSubFolder(Me.FullNameWithoutRoot).FullName, value.NewFile(Me.FullNameWithoutRoot).FullName)
        End Set
    End Property
    ''' <summary>
    ''' A relative path resolves against the current directory, so it differs from its full form,
    ''' while an absolute path matches it without regard to case.
    ''' </summary>
    Shared Function IsFullyQualified(ByVal path As String) As Boolean
        Return path.ToLower = IO.Path.GetFullPath(path).ToLower
    End Function
    ''' <summary>
    ''' Parent walks upward, so the reversal leaves the chain root-first. For C:\a\f.txt the result
    ''' is C:\, a\, f.txt.
    ''' </summary>
    Function ToFileSystemObjects() As FileSystemObjects
        Dim fsos As New FileSystemObjects
        fsos.Add(Me)

        Dim dir As Folder = Parent
        Do Until dir Is Nothing
            fsos.Add(dir)
            dir = dir.Parent
        Loop

        fsos.Reverse()
        Return fsos
    End Function
    ReadOnly Property DriveLetter() As String
        Get
            ' Returns the text before the first colon, which for C:\a is C, and for a path with no
            ' colon is the whole path.
            Return FullName.Split(":"c)(0)
        End Get
    End Property


    Sub Delete()
        mfsi.Delete()
    End Sub
    Sub Delete(ByVal deleteEmptyParents As Boolean)
        Delete(deleteEmptyParents, Nothing)
    End Sub
    ''' <summary>
    ''' The parent is captured before the delete so the upward walk can still start from it. Each
    ''' empty ancestor is deleted in turn. The walk stops at the first ancestor that is not empty or
    ''' equals dontDelete, and dontDelete itself is kept.
    ''' </summary>
    Sub Delete(ByVal deleteEmptyParents As Boolean, ByVal dontDelete As Folder)
        Dim parentFolder As Folder = Me.Parent

        Me.Delete()

        If Not deleteEmptyParents Then Exit Sub

        Do Until parentFolder Is Nothing
            If dontDelete IsNot Nothing AndAlso parentFolder.Equals(dontDelete) Then Exit Sub

            If Not parentFolder.IsEmpty Then Exit Sub

            parentFolder.Delete()

            parentFolder = parentFolder.Parent

        Loop

    End Sub

    ReadOnly Property FileSystemInfo() As System.IO.FileSystemInfo
        Get
            Return Me.mfsi
        End Get
    End Property
    ReadOnly Property IsFolder() As Boolean
        Get
            Return TypeOf Me Is Folder
        End Get
    End Property
    ReadOnly Property IsFile() As Boolean
        Get
            Return TypeOf Me Is File
        End Get
    End Property

    ''' <summary>
    ''' Compares FullName without regard to case. Because folder names always end in a backslash, a
    ''' folder and a file with the same path text never match.
    ''' </summary>
    Overloads Function Equals(ByVal fso As FileSystemObject) As Boolean
        Return Me.FullName.ToLower = fso.FullName.ToLower
    End Function
    Sub Create()
        If IsFolder Then
            Me.ToDirectoryInfo.Create()
        Else
            ' Create returns an open stream, which is closed at once so no handle stays open on
            ' the new file.
            Me.ToFileInfo.Create.Close()
        End If
    End Sub
    Function IsUnder(ByVal dir As Folder) As Boolean
        ' This is a case-insensitive prefix test. The trailing backslash on folder names keeps
        ' C:\ab from counting as under C:\a\.
        Return Me.FullName.ToLower.StartsWith(dir.FullName.ToLower)
    End Function
    ReadOnly Property ToFileInfo() As System.IO.FileInfo
        Get
            Return CType(mfsi, System.IO.FileInfo)
        End Get
    End Property
    ReadOnly Property ToDirectoryInfo() As System.IO.DirectoryInfo
        Get
            Return CType(mfsi, System.IO.DirectoryInfo)
        End Get
    End Property


    ReadOnly Property ToFile() As File
        Get
            Return CType(Me, File)
        End Get
    End Property
    ReadOnly Property ToFolder() As Folder
        Get
            Return CType(Me, Folder)
        End Get
    End Property

    ''' <summary>
    ''' Takes each entry's key as its array index, so the names come out root-first. For C:\a\f.txt
    ''' this gives C:, a, f.txt, since Name trims the trailing backslash.
    ''' </summary>
    Function Elements() As String()
        Dim fsos As FileSystemObjects = Me.ToFileSystemObjects()
        Dim strEles(fsos.Count - 1) As String

        For Each de As DictionaryEntry In fsos.ToEnumerate
            strEles(CInt(de.Key)) = CType(de.Value, FileSystemObject).Name
        Next

        Return strEles
    End Function
    ''' <summary>
    ''' Gives the path relative to fso when this lies under it, trimming backslashes at either end.
    ''' Removing C:\a\ from C:\a\b\f.txt gives b\f.txt, and a path not under fso comes back
    ''' unchanged.
    ''' </summary>
    Function Remove(ByVal fso As FileSystemObject) As String
        If Me.FullName.ToLower.StartsWith(fso.FullName.ToLower) Then
            Return Me.FullName.Substring(fso.FullName.Length).Trim("\".ToCharArray)
        Else
            Return Me.FullName
        End If
    End Function
    ''' <summary>
    ''' A missing file counts as 0 bytes, and its existence is not refreshed first. A folder total
    ''' is the sum over its children, cached in mbytes, and -1 means it is not computed yet. Only
    ''' this folder recomputes on refresh, while child folders reuse their own caches.
    ''' </summary>
    Function Length(Optional ByVal refresh As Boolean = False) As Long Implements utility.ISizable.Length
        If IsFile Then
            If Me.Exists(False) Then
                Return ToFileInfo().Length
            Else
                Return 0
            End If
        Else
            If refresh Or mbytes = -1 Then
                Dim total As Long = 0
                For Each sizable As ISizable In CType(Me, Folder).FileSystemObjects
                    total += sizable.Length
                Next
                mbytes = total
            End If
            Return mbytes
        End If
    End Function
    Function Megabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Megabytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Megabytes
    End Function
    Function Kilobytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Kilobytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Kilobytes
    End Function
    Function Gigabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Gigabytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Gigabytes
    End Function
    Function Terabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Terabytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Terabytes
    End Function

    MustOverride ReadOnly Property IsEmpty() As Boolean?


    Property FullName() As String
        Get
            ' Folder names always get a trailing backslash, and Name and Equals depend on that.
            Dim strPath As String = mfsi.FullName
            If IsFolder AndAlso Not strPath.EndsWith("\") Then strPath &= "\"
            Return strPath
        End Get
        Set(ByVal value As String)
            ' Setting FullName only builds a new FileSystemInfo of the same kind. Nothing on disk
            ' is moved or renamed.
            If IsFile Then
                mfsi = New System.IO.FileInfo(value)
            ElseIf IsFolder Then
                mfsi = New System.IO.DirectoryInfo(value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Joins every chain element after the root. For C:\a\b\f.txt that builds \a\b\f.txt, and
    ''' Substring(1) drops the leading separator to give a\b\f.txt. A folder gets a trailing
    ''' separator, and the root folder itself gives an empty string.
    ''' </summary>
    ReadOnly Property FullNameWithoutRoot() As String
        Get
            Dim strResult As String = ""
            Dim firstPass As Boolean = True
            Dim dirSep As Char = IO.Path.DirectorySeparatorChar
            Dim fso As FileSystemObject = Nothing
            For Each fso In ToFileSystemObjects()
                If firstPass Then
                    firstPass = False
                Else
                    strResult &= dirSep & fso.Name
                End If
            Next
            If TypeOf fso Is Folder Then
                strResult &= dirSep
            End If
            Return strResult.Substring(1)
        End Get
    End Property
    Property Name() As String
        Get
            Return mfsi.Name.TrimEnd("\".ToCharArray)
        End Get
        Set(ByVal value As String)
            ' Points this object at the path its parent builds for the new name.
            If IsFolder Then
                SetFso(Parent.NewSubFolder(value))
            Else
                SetFso(Parent.NewFile(value))
            End If
        End Set
    End Property
    Function Exists(Optional ByVal refresh As Boolean = False) As Boolean Implements ICopyable.Exists
        If refresh Then mfsi.Refresh()
        Return mfsi.Exists
    End Function
    ''' <summary>
    ''' A root folder has no parent and returns Nothing. A file always returns a new Folder for its
    ''' directory, and each call builds a new instance.
    ''' </summary>
    ReadOnly Property Parent() As Folder
        Get
            If TypeOf Me Is Folder Then
                If Me.ToDirectoryInfo.Parent IsNot Nothing Then
                    Return New Folder(Me.ToDirectoryInfo.Parent)
                Else
                    Return Nothing
                End If
            Else
                Return New Folder(Me.ToFileInfo.Directory)
            End If
        End Get
    End Property
    ReadOnly Property Grandparent() As Folder
        Get
            Dim p As Folder = Parent()
            If p Is Nothing Then Return Nothing
            Return p.Parent()
        End Get
    End Property

    ReadOnly Property IsUNC() As Boolean
        Get
            Return FullName.StartsWith("\\")
        End Get
    End Property
    ReadOnly Property Drive() As Drive
        Get
            ' A UNC path has no drive, so the result is Nothing.
            If IsUNC Then Return Nothing
            Return New Drive(CType(Me, Folder))
        End Get
    End Property

    Property ToStringCase() As StringCase
        Get
            Return mtoStringCase
        End Get
        Set(ByVal value As StringCase)
            mtoStringCase = value
        End Set
    End Property

    Property ToStringPathStyle() As PathStyle
        Get
            Return mpathStyle
        End Get
        Set(ByVal value As PathStyle)
            mpathStyle = value
        End Set
    End Property

    ''' <summary>
    ''' Picks the path form first and then applies the case setting. A path style other than
    ''' Fullname or Filename gives an empty string.
    ''' </summary>
    Overloads Overrides Function ToString() As String
        Dim strName As String = ""

        Select Case Me.ToStringPathStyle

            Case PathStyle.Fullname
                strName = Me.FullName

            Case PathStyle.Filename
                strName = Me.Name

        End Select

        Select Case Me.ToStringCase
            Case StringCase.LowerCase
                strName = strName.ToLower
            Case StringCase.UpperCase
                strName = strName.ToUpper
            Case Else

        End Select

        Return strName
    End Function

    Overloads Function NameEquals(ByVal name As String) As Boolean
        Return name.ToLower = Me.Name.ToLower
    End Function
    Overloads Function NameEquals(ByVal fso As FileSystemObject) As Boolean
        Return Me.NameEquals(fso.Name)
    End Function
    ReadOnly Property LastWriteTime() As Date
        Get
            Return Me.mfsi.LastWriteTime
        End Get
    End Property


    Private mfsi As System.IO.FileSystemInfo
    ''' <summary>
    ''' Holds the cached folder size, with -1 meaning not computed. Files never use it.
    ''' </summary>
    Private mbytes As Long = -1
    Private mtoStringCase As StringCase = StringCase.DontChange
    Private mpathStyle As PathStyle = PathStyle.Fullname

    MustOverride Overloads Sub CopyTo(ByVal fso As FileSystemObject) Implements ICopyable.CopyTo
    MustOverride Overloads Sub CopyTo(ByVal fso As FileSystemObject, ByVal overwrite As Boolean) Implements ICopyable.CopyTo

    ''' <summary>
    ''' Keeps the elements of this path from the last element of fso onward, so fso's own name is
    ''' included. Stripping C:\a\ from C:\a\b\f.txt takes elements 1 to 3 and gives a\b\f.txt. The
    ''' path is returned whole when it is shorter than fso, and the element names are not compared.
    ''' </summary>
    Overloads Function FullNameStrip(ByVal fso As FileSystemObject) As String
        Dim dirty As Boolean
        Dim strThis As String() = Me.Elements
        Dim strParent As String() = fso.Elements

        Dim strResult As String = ""
        dirty = False
        If strThis.Count < strParent.Count Then
            Return Me.FullName
        Else
            For i As Integer = strParent.Count - 1 To strThis.Count - 1
                If dirty Then
                    strResult &= "\"
                Else
                    dirty = True
                End If
                strResult &= strThis(i)
            Next
        End If

        Return strResult

    End Function
End Class
End Namespace
