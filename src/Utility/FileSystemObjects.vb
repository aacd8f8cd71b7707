' Holds an ordered list of FileSystemObject items that may contain duplicates and supports
' filtering, set-style joins, bulk copy, delete and size totals. Every Add overload ends in
' Add(fso, addOnlyIfUnique). That overload skips an item only when uniqueness is asked for and
' Contains finds an item with the same path, ignoring case. The + operators concatenate and keep
' duplicates, while Or builds a union. The total size is cached after the first count until a
' refresh is asked for.
Option Strict On
Option Explicit On
Namespace Utility
Public Class FileSystemObjects
    Inherits UtilityCollectionBase
    Implements utility.ISizable
    Implements utility.ICopyable

    Event AfterCopy(ByVal src As FileSystemObject, ByVal dst As FileSystemObject) Implements ICopyable.AfterCopy

    ''' <summary>
    ''' Holds the cached total size, with -1 meaning not counted yet. Adding or removing items does
    ''' not reset it.
    ''' </summary>
    Private mbytes As Long = -1

    Sub New()

    End Sub
    Sub New(ByVal col As ICollection)
        For Each fso As FileSystemObject In col
            Me.Add(fso)
        Next
    End Sub
    Sub New(ByVal ParamArray fsos As FileSystemObject())
        For Each fso As FileSystemObject In fsos
            Me.Add(fso)
        Next
    End Sub

    ''' <summary>
    ''' Lists the lowercased file extensions in order of first appearance, skipping files with no
    ''' extension and repeats. Folders are ignored.
    ''' </summary>
    ReadOnly Property DistictExtensions() As ArrayList
        Get
            Dim strExt As String
            Dim al As New ArrayList
            For Each fileItem As File In Where(Function(f As FileSystemObject) TypeOf f Is File)
                strExt = fileItem.Extension.ToLower
                If strExt = "" OrElse al.Contains(strExt) Then Continue For
                al.Add(fileItem.Extension.ToLower)
            Next
            Return al
        End Get
    End Property
    Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder
        For Each fso As FileSystemObject In Me
            sb.AppendLine(fso.ToString)
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Builds a new collection that holds the same object references that pass the test. The source
    ''' list is not changed.
    ''' </summary>
    Function Where(ByVal predicate As Func(Of FileSystemObject, Boolean)) As FileSystemObjects
        Dim SubSetSources As New FileSystemObjects
        For Each fso As FileSystemObject In Me.IEnumerable.Where(predicate)
            SubSetSources.Add(fso)
        Next
        Return SubSetSources
    End Function
    ''' <summary>
    ''' Tests only the File items, so folders are never in the result.
    ''' </summary>
    Function Where(ByVal predicate As Func(Of File, Boolean)) As FileSystemObjects
        Dim SubSetSources As New FileSystemObjects
        For Each fso As File In Me.OfType(Of File).Where(predicate)
            SubSetSources.Add(fso)
        Next
        Return SubSetSources
    End Function
    ''' <summary>
    ''' Keeps one lazy OfType view per instance. Because it is lazy, each enumeration reads the
    ''' current list contents.
    ''' </summary>
    ReadOnly Property IEnumerable() As IEnumerable(Of FileSystemObject)
        Get
            Static _IEnumerable As IEnumerable(Of FileSystemObject) = Nothing

            If _IEnumerable Is Nothing Then
                _IEnumerable = Me.OfType(Of FileSystemObject)
            End If
            Return _IEnumerable
        End Get
    End Property
    Overloads Sub Add(ByVal col As ICollection)
        Add(col, False)
    End Sub
    Overloads Sub Add(ByVal col As ICollection, ByVal addOnlyIfUnique As Boolean)
        For Each fso As FileSystemObject In col
            Add(fso, addOnlyIfUnique)
        Next
    End Sub
    ''' <summary>
    ''' Concatenates into a new collection without removing duplicates. Neither operand is changed.
    ''' </summary>
    Shared Operator +(ByVal fsos As FileSystemObjects, ByVal col As ICollection) As FileSystemObjects
        Dim nfsos As New FileSystemObjects
        nfsos.Add(fsos)
        nfsos.Add(col)
        Return nfsos
    End Operator
    ''' <summary>
    ''' Builds a union. Later items whose path equals an earlier one, ignoring case, are dropped,
    ''' including repeats inside fsos itself.
    ''' </summary>
    Shared Operator Or(ByVal fsos As FileSystemObjects, ByVal col As ICollection) As FileSystemObjects
        Dim nfsos As New FileSystemObjects
        nfsos.Add(fsos, True)
        nfsos.Add(col, True)
        Return nfsos
    End Operator

    ''' <summary>
    ''' Anything that is not a FileInfo is cast to DirectoryInfo, so another FileSystemInfo subtype
    ''' would fail the cast.
    ''' </summary>
    Overloads Function Add(ByVal fsi As System.IO.FileSystemInfo) As FileSystemObject
        If TypeOf fsi Is System.IO.FileInfo Then
            Return Me.Add(CType(fsi, System.IO.FileInfo))
        Else
            Return Me.Add(CType(fsi, System.IO.DirectoryInfo))
        End If
    End Function

    Overloads Function Add(ByVal file As System.IO.FileInfo) As FileSystemObject
        Return Me.Add(New File(file))
    End Function
    Overloads Function Add(ByVal dir As System.IO.DirectoryInfo) As FileSystemObject
        Return Me.Add(New Folder(dir))
    End Function
    Overloads Function Add(ByVal dir As Folder) As FileSystemObject
        Return Me.Add(CType(dir, FileSystemObject))
    End Function
    Overloads Function Add(ByVal fso As FileSystemObject) As FileSystemObject
        Return Me.Add(fso, False)
    End Function
    Overloads Function Add(ByVal fso As FileSystemObject, ByVal addOnlyIfUnique As Boolean) As FileSystemObject

        ' The uniqueness check scans the whole list, so building a unique set of n items takes
        ' quadratic time. A skipped item returns Nothing.
        If addOnlyIfUnique AndAlso Me.Contains(fso) Then Return Nothing

        List.Add(fso)
        Return fso
    End Function

    Shared Operator +(ByVal l As FileSystemObjects, ByVal r As FileSystemObject) As FileSystemObjects
        Dim fsos As New FileSystemObjects
        fsos.Add(l)
        fsos.Add(r)
        Return fsos
    End Operator

    ''' <summary>
    ''' Takes a snapshot, clears the list and adds the items back in reverse. ToFileSystemObjects
    ''' relies on this to turn its leaf-first walk into root-first order.
    ''' </summary>
    Sub Reverse()
        Dim al As ArrayList = ToArrayList()
        Clear()
        al.Reverse()
        For Each fso As FileSystemObject In al
            Add(fso)
        Next
    End Sub
    Function ToArrayList() As ArrayList
        Dim al As New ArrayList

        For Each fso As FileSystemObject In Me
            al.Add(fso)
        Next

        Return al
    End Function

    Default ReadOnly Property Item(ByVal ix As Integer) As FileSystemObject
        Get
            Return CType(List.Item(ix), FileSystemObject)
        End Get
    End Property
    ''' <summary>
    ''' Removes every item whose path equals fso, ignoring case. Walking backward keeps the indexes
    ''' valid as items are removed.
    ''' </summary>
    Sub Remove(ByVal fso As FileSystemObject)
        Dim f As FileSystemObject
        For i As Integer = Count - 1 To 0 Step -1
            f = Item(i)
            If f.Equals(fso) Then
                List.Remove(f)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Deletes each entry on disk and then drops it from the list, starting from the end. If a
    ''' delete throws, the items before it stay in the list.
    ''' </summary>
    Sub Delete()
        Dim fso As FileSystemObject
        For i As Integer = Count - 1 To 0 Step -1
            fso = Item(i)
            fso.Delete()
            List.RemoveAt(i)
        Next
    End Sub
    ''' <summary>
    ''' An empty collection totals 0. Without refresh the first total computed is returned even
    ''' after the list changes, and with refresh each child is also refreshed.
    ''' </summary>
    Function Length(Optional ByVal refresh As Boolean = False) As Long Implements utility.ISizable.Length
        If refresh Or mbytes = -1 Then
            mbytes = 0
            For Each fso As FileSystemObject In Me
                mbytes += fso.Length(refresh)
            Next
        End If
        Return mbytes
    End Function
    Function Kilobytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Kilobytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Kilobytes
    End Function
    Function Megabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Megabytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Megabytes
    End Function
    Function Gigabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Gigabytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Gigabytes
    End Function
    Function Terabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Terabytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Terabytes
    End Function

    Sub CopyTo(ByVal fso As FileSystemObject) Implements ICopyable.CopyTo
        CopyTo(fso, False)
    End Sub
    ''' <summary>
    ''' Copies the items one at a time in list order into the same target, passing overwrite through
    ''' to each item.
    ''' </summary>
    Sub CopyTo(ByVal fso As FileSystemObject, ByVal overwrite As Boolean) Implements ICopyable.CopyTo
        For Each obj As FileSystemObject In Me
            obj.CopyTo(fso, overwrite)
        Next
    End Sub
    ''' <summary>
    ''' Stops at the first missing item. An empty collection counts as existing.
    ''' </summary>
    Function Exists(Optional ByVal refresh As Boolean = False) As Boolean Implements ICopyable.Exists
        For Each obj As FileSystemObject In Me
            If obj.Exists(refresh) = False Then Return False
        Next
        Return True
    End Function
    Overloads Function Contains(ByVal fso As FileSystemObject) As Boolean
        For Each obj As FileSystemObject In Me
            If obj.Equals(fso) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Makes a shallow copy: the new list holds the same object references, so a change to an item
    ''' shows in both lists.
    ''' </summary>
    Function Clone() As FileSystemObjects
        Dim fsos As New FileSystemObjects
        For Each fso As FileSystemObject In Me
            fsos.Add(fso)
        Next
        Return fsos
    End Function

End Class
End Namespace
