Namespace Utility
Public Class CopyJobs
    Inherits CollectionBase
    Implements ISizable, IBreakable
    Public Event AfterCopy(ByVal src As ICopyable, ByVal dst As FileSystemObject)

    ''' <summary>
    ''' Starts with no collection-wide destination, so each job must carry its own Destination or
    ''' one must be assigned here before Run.
    ''' </summary>
    Public Sub New()
        mdest = Nothing
        mtestSize = False
    End Sub
    ''' <summary>
    ''' The given destination becomes the fallback for every job whose own Destination is left as
    ''' Nothing.
    ''' </summary>
    Public Sub New(dest As ICopyable)
        mdest = dest
        mtestSize = False
    End Sub

    ''' <summary>
    ''' Shared default destination, read by CopyJob.Destination whenever a job's own destination is
    ''' Nothing.
    ''' </summary>
    Private mdest As FileSystemObject
    Public Property Destination() As FileSystemObject
        Get
            Return mdest
        End Get
        Set(ByVal value As FileSystemObject)
            mdest = value
        End Set
    End Property
    ''' <summary>
    ''' Builds a new collection from lhs without the given job, matched by reference, so every
    ''' occurrence of that exact instance is dropped and lhs itself is unchanged. The kept jobs keep
    ''' their original owner, because Add only sets CopyJobs on jobs that have none.
    ''' </summary>
    Public Overloads Shared Operator -(ByVal lhs As CopyJobs, ByVal rhs As CopyJob) As CopyJobs
        Dim ret As New CopyJobs
        For Each v As CopyJob In lhs
            If v Is rhs Then Continue For
            ret.Add(v)
        Next
        Return ret
    End Operator
    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder
        For Each cj As CopyJob In Me
            sb.AppendLine(cj.ToString)
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Rebuilt on every read, in collection order, skipping jobs with no source; each uniqueness
    ''' check in the Add overloads pays for a full scan.
    ''' </summary>
    Public ReadOnly Property Sources As ArrayList
        Get
            Dim list As New ArrayList
            For Each cj As CopyJob In Me
                If cj.Source IsNot Nothing Then
                    list.Add(cj.Source)
                End If
            Next
            Return list
        End Get
    End Property
    ''' <summary>
    ''' Only an unowned job gets this collection as its owner. A job that already belongs elsewhere
    ''' keeps its first owner, and its inherited Destination, Overwrite and TestSize still come from
    ''' there.
    ''' </summary>
    Public Function Add(cj As CopyJob) As CopyJob
        If cj.CopyJobs Is Nothing Then cj.CopyJobs = Me
        Me.List.Add(cj)
        Return cj
    End Function
    ''' <summary>
    ''' Returns Nothing instead of adding when an equal source is already present;
    ''' ArrayList.Contains compares with Equals, not by reference.
    ''' </summary>
    Public Function Add(cj As CopyJob, addOnlyIfUniqueSource As Boolean) As CopyJob
        If addOnlyIfUniqueSource Then
            If Sources.Contains(cj.Source) Then Return Nothing
        End If
        Return Me.Add(cj)
    End Function
    Public Function Add(src As ICopyable) As CopyJob
        Return Me.Add(New CopyJob(src))
    End Function
    Public Function Add(src As ICopyable, id As String) As CopyJob
        Return Me.Add(New CopyJob(src, id))
    End Function
    ''' <summary>
    ''' Same duplicate rule as above, but checked before a new CopyJob is built around src, so a
    ''' rejected source creates no job.
    ''' </summary>
    Public Function Add(src As ICopyable, addOnlyIfUnique As Boolean) As CopyJob
        If addOnlyIfUnique Then
            If Sources.Contains(src) Then Return Nothing
        End If
        Return Me.Add(New CopyJob(src))
    End Function

    Public Function Add(src As ICopyable, dest As FileSystemObject, addOnlyIfUniqueSource As Boolean) As CopyJob
        If addOnlyIfUniqueSource Then
            If Me.Sources.Contains(src) Then Return Nothing
        End If
        Return Me.Add(src, dest)
    End Function
    ''' <summary>
    ''' The returned collection holds only the jobs actually added (duplicates skipped yield
    ''' Nothing). Those jobs are owned by this collection, not by the returned one, because Add set
    ''' their owner first.
    ''' </summary>
    Public Function Add(sources As FileSystemObjects, addOnlyIfUniqueSource As Boolean) As CopyJobs
        Dim ret As New CopyJobs
        For Each src As ICopyable In sources
            Dim cj As CopyJob = Add(src, addOnlyIfUniqueSource)
            If cj IsNot Nothing Then
                ret.Add(cj)
            End If
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Like the overload above, but each new job gets dest as its own destination instead of
    ''' inheriting this collection's one.
    ''' </summary>
    Public Function Add(sources As FileSystemObjects, dest As Folder, addOnlyIfUniqueSource As Boolean) As CopyJobs
        Dim ret As New CopyJobs
        For Each src As ICopyable In sources
            Dim cj As CopyJob = Add(src, dest, addOnlyIfUniqueSource)
            If cj IsNot Nothing Then
                ret.Add(cj)
            End If
        Next
        Return ret
    End Function
    Public Function Add(src As ICopyable, dst As FileSystemObject) As CopyJob
        Return Add(New CopyJob(src, dst))
    End Function
    Public Sub Remove(job As CopyJob)
        Me.List.Remove(job)
    End Sub
    Default Public ReadOnly Property Item(ix As Integer) As CopyJob
        Get
            Return Me.List.Item(ix)
        End Get
    End Property
    ''' <summary>
    ''' Returns the first job whose Id equals id, skipping jobs that have no Id; returns Nothing
    ''' when none matches.
    ''' </summary>
    Default Public ReadOnly Property Item(id As String) As CopyJob
        Get
            For Each cj As CopyJob In Me
                If cj.Id IsNot Nothing AndAlso cj.Id = id Then Return cj
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Walks backwards so that removing a job does not shift the indexes still to be visited. Every
    ''' job whose FileSystemObject source equals fso is removed; jobs with other source kinds are
    ''' ignored.
    ''' </summary>
    Public Sub Remove(fso As FileSystemObject)
        For ix As Integer = Me.Count - 1 To 0 Step -1
            Dim cj As CopyJob = Me(ix)
            If TypeOf cj.Source Is FileSystemObject Then
                Dim fsoSource As FileSystemObject = cj.Source
                If fsoSource.Equals(fso) Then
                    Me.Remove(cj)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' True if any of the given objects is a source here; an empty argument list gives False.
    ''' </summary>
    Public Function Contains(ParamArray srcs() As FileSystemObject) As Boolean
        For Each src As FileSystemObject In srcs
            If Me.Contains(src) Then Return True
        Next
        Return False
    End Function
    Public Function Contains(src As FileSystemObject) As Boolean
        For Each cj As CopyJob In Me
            If Not TypeOf cj.Source Is FileSystemObject Then Continue For
            If src.Equals(CType(cj.Source, FileSystemObject)) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Matches by reference, unlike the FileSystemObject overload, which uses Equals on sources.
    ''' </summary>
    Public Function Contains(job As CopyJob) As Boolean
        For Each cj As CopyJob In Me
            If job Is cj Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Collection-wide default, used by jobs whose own Overwrite was never set.
    ''' </summary>
    Private moverwrite As Boolean
    Public Property Overwrite As Boolean
        Get
            Return moverwrite
        End Get
        Set(value As Boolean)
            moverwrite = value
        End Set
    End Property
    Private mtestSize As Boolean
    Public Property TestSize As Boolean
        Get
            Return mtestSize
        End Get
        Set(value As Boolean)
            mtestSize = value
        End Set
    End Property
    ''' <summary>
    ''' The byte counter restarts on each Run. The handler is removed before it is added so a job
    ''' run again, or shared with another run, has exactly one subscription and its bytes are not
    ''' counted twice.
    ''' </summary>
    Public Sub Run()
        ResetBytesCopied()
        For Each j As CopyJob In Me
            RemoveHandler j.AfterCopy, AddressOf CopyJob_AfterCopy
            AddHandler j.AfterCopy, AddressOf CopyJob_AfterCopy
            mcurrentlyRunningCopyJob = j
            j.Run()
        Next
    End Sub
    ''' <summary>
    ''' Holds the last job started; it stays set after Run finishes.
    ''' </summary>
    Private mcurrentlyRunningCopyJob As CopyJob
    Public ReadOnly Property CurrentlyRunningCopyJob As CopyJob
        Get
            Return mcurrentlyRunningCopyJob
        End Get
    End Property
    Private Sub ResetBytesCopied()
        mbytesCopied = 0
    End Sub
    Private mbytesCopied As Long
    ''' <summary>
    ''' Adds the length of the object reported as copied, then relays the event to this collection's
    ''' own listeners.
    ''' </summary>
    Private Sub CopyJob_AfterCopy(ByVal src As ICopyable, ByVal dst As FileSystemObject)
        mbytesCopied += src.Length
        RaiseEvent AfterCopy(src, dst)
    End Sub
    Public ReadOnly Property BytesCopied As Long
        Get
            Return mbytesCopied
        End Get
    End Property
    Public ReadOnly Property KilobytesCopied As Double
        Get
            Return ByteSize.GetInstance(BytesCopied).Kilobytes
        End Get
    End Property
    Public ReadOnly Property MegabytesCopied As Double
        Get
            Return ByteSize.GetInstance(BytesCopied).Megabytes
        End Get
    End Property

    ''' <summary>
    ''' Sums only jobs whose source currently exists, so missing sources count as zero rather than
    ''' failing.
    ''' </summary>
    Public Function Length(Optional ByVal refresh As Boolean = False) As Long Implements ISizable.Length
        Dim len As Long = 0
        For Each cj As CopyJob In Me
            If cj.Exists Then
                len += cj.Length(refresh)
            End If
        Next
        Return len
    End Function
    Public Function Kilobytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Kilobytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Kilobytes
    End Function
    Public Function Megabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Megabytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Megabytes
    End Function
    Public Function Gigabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Gigabytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Gigabytes
    End Function
    Public Function Terabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Terabytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Terabytes
    End Function

    ''' <summary>
    ''' First gathers every job's own rules, then flags file destinations shared by several jobs.
    ''' The first job with a given file is recorded; each later one adds a message, so three jobs to
    ''' one file give two messages. Folder destinations may be shared freely.
    ''' </summary>
    Public ReadOnly Property BrokenRules As System.Collections.ArrayList Implements IBreakable.BrokenRules
        Get
            Dim al As New ArrayList
            For Each cj As CopyJob In Me
                al.AddRange(cj.BrokenRules)
            Next
            Dim foundDestinations As New FileSystemObjects
            For Each cj As CopyJob In Me
                If cj.Destination Is Nothing Then Continue For
                If Not cj.Destination.IsFile Then Continue For
                If foundDestinations.Contains(cj.Destination) Then
                    al.Add("The same destination file belongs to multiple CopyJobs: " & cj.Destination.FullName)
                Else
                    foundDestinations.Add(cj.Destination)
                End If
            Next
            Return al
        End Get
    End Property
    ''' <summary>
    ''' Recomputes BrokenRules on each call, which checks existence on disk again.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean Implements IBreakable.IsValid
        Get
            Return Me.BrokenRules.Count = 0
        End Get
    End Property


    ''' <summary>
    ''' The returned collection holds the same job instances, whose owner stays this collection.
    ''' </summary>
    Public Function Where(predicate As Func(Of CopyJob, Boolean)) As CopyJobs
        Dim a As New CopyJobs
        For Each s As CopyJob In Me.OfType(Of CopyJob).Where(predicate)
            a.Add(s)
        Next
        Return a
    End Function
End Class
Public Class CopyJob
    Implements ICopyable, IBreakable
    ''' <summary>
    ''' Relays the source's own AfterCopy, raised through the WithEvents handler below.
    ''' </summary>
    Public Event AfterCopy(ByVal src As FileSystemObject, ByVal dst As FileSystemObject) Implements ICopyable.AfterCopy

    Public Sub New()
    End Sub
    Public Sub New(ByVal src As ICopyable, ByVal dst As FileSystemObject)
        Me.New(src)
        Destination = dst
    End Sub
    Public Sub New(ByVal src As ICopyable)
        Me.Source = src
    End Sub
    Public Sub New(ByVal src As ICopyable, ByVal id As String)
        Me.New(src)
        mid = id
    End Sub
    Private mid As String = Nothing
    Public ReadOnly Property Id As String
        Get
            Return mid
        End Get
    End Property
    Private msrcPattern As String = Nothing
    Public Property SourcePattern As String
        Get
            Return msrcPattern
        End Get
        Set(value As String)
            msrcPattern = value
        End Set
    End Property
    ''' <summary>
    ''' Asks the source directly, so it needs a non-null Source.
    ''' </summary>
    Public Function Exists(Optional ByVal refresh As Boolean = False) As Boolean Implements ICopyable.Exists
        Return Me.Source.Exists(refresh)
    End Function
    Private cpjobs As CopyJobs
    Public Property CopyJobs As CopyJobs
        Get
            Return cpjobs
        End Get
        Set(value As CopyJobs)
            cpjobs = value
        End Set
    End Property
    ''' <summary>
    ''' Tri-state stored as an Integer: -1 means unset and the owning collection's value is used, 1
    ''' is True, 0 is False.
    ''' </summary>
    Private mtestSize As Integer = -1
    Public Property TestSize As Boolean
        Get
            If mtestSize = -1 Then
                Return Me.CopyJobs.TestSize
            Else
                Return mtestSize = 1
            End If
        End Get
        Set(value As Boolean)
            ' CInt(True) is -1 in Visual Basic, so Abs turns True into 1 and False into 0, leaving
            ' -1 free to mean unset.
            mtestSize = Math.Abs(CInt(value))
        End Set
    End Property
    ''' <summary>
    ''' Same tri-state scheme as mtestSize; while it is -1 the job must belong to a CopyJobs to
    ''' answer.
    ''' </summary>
    Private moverwrite As Integer = -1
    Public Property Overwrite As Boolean
        Get
            Return If(moverwrite = -1, _
                       Me.CopyJobs.Overwrite, _
                       moverwrite = 1)
        End Get
        Set(value As Boolean)
            moverwrite = Math.Abs(CInt(value))
        End Set
    End Property
    ''' <summary>
    ''' Declared WithEvents so msource_AfterCopy follows whichever source is currently assigned.
    ''' </summary>
    Private WithEvents msource As ICopyable
    Public Property Source As ICopyable
        Get
            Return msource
        End Get
        Set(value As ICopyable)
            msource = value
        End Set
    End Property
    Private Sub msource_AfterCopy(ByVal src As ICopyable, ByVal dst As FileSystemObject) Handles msource.AfterCopy
        RaiseEvent AfterCopy(src, dst)
    End Sub
    Private mdestination As FileSystemObject = Nothing
    Public Property Destination As FileSystemObject
        Get
            ' A job's own destination wins; only when it is Nothing and the job has an owner is
            ' the collection's destination returned.
            If mdestination Is Nothing And Not Me.CopyJobs Is Nothing Then
                Return Me.CopyJobs.Destination
            End If
            Return mdestination
        End Get
        Set(value As FileSystemObject)
            mdestination = value
        End Set
    End Property

    ''' <summary>
    ''' Compares lengths without refreshing, so cached sizes may be used; both Source and
    ''' Destination must be set.
    ''' </summary>
    Public ReadOnly Property SameSize As Boolean
        Get
            Return Me.Source.Length = Me.Destination.Length
        End Get
    End Property
    ''' <summary>
    ''' With TestSize on and equal lengths, nothing is copied. Otherwise the folder that must hold
    ''' the result is created first: the parent for a file destination, the destination itself
    ''' otherwise. The copy then uses the effective Overwrite, own or inherited.
    ''' </summary>
    Public Sub Run()
        If Me.TestSize AndAlso Me.SameSize Then Exit Sub
        Dim dst As FileSystemObject = Me.Destination
        If TypeOf dst Is File Then
            dst.Parent.Create(True)
        Else
            dst.ToFolder.Create(True)
        End If
        Me.CopyTo(dst, Me.Overwrite)
    End Sub
    ''' <summary>
    ''' Always passes False, ignoring the Overwrite property; only Run applies it.
    ''' </summary>
    Public Sub CopyTo(ByVal fso As FileSystemObject) Implements ICopyable.CopyTo
        CopyTo(fso, False)
    End Sub
    ''' <summary>
    ''' A folder source is copied with SourcePattern so that only matching contents are taken; any
    ''' other source uses its own CopyTo.
    ''' </summary>
    Public Sub CopyTo(ByVal fso As FileSystemObject, ByVal overwrite As Boolean) Implements ICopyable.CopyTo
        Dim src As ICopyable = Me.Source
        If TypeOf src Is Folder Then
            CType(src, Folder).CopyTo(fso, overwrite, False, Me.SourcePattern)
        Else
            Me.Source.CopyTo(fso, overwrite)
        End If
    End Sub
    ''' <summary>
    ''' For a folder with a pattern, the size comes from the matching objects only, and refresh is
    ''' not passed on in that case.
    ''' </summary>
    Public Function Length(Optional refresh As Boolean = False) As Long Implements ISizable.Length
        If TypeOf Me.Source Is Folder Then
            If Me.SourcePattern IsNot Nothing Then
                Return CType(Me.Source, Folder).GetFileSystemObjects(Me.SourcePattern).Length
            End If
        End If
        Return Me.Source.Length(refresh)
    End Function
    Public Function Kilobytes(Optional refresh As Boolean = False) As Double Implements ISizable.Kilobytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Kilobytes
    End Function
    Public Function Megabytes(Optional refresh As Boolean = False) As Double Implements ISizable.Megabytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Megabytes
    End Function
    Public Function Gigabytes(Optional refresh As Boolean = False) As Double Implements ISizable.Gigabytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Gigabytes
    End Function
    Public Function Terabytes(Optional refresh As Boolean = False) As Double Implements ISizable.Terabytes
        Return ByteSize.GetInstance(Me.Length(refresh)).Terabytes
    End Function
    Private mtoStringOverride As String = Nothing
    Public Property ToStringOverride As String
        Get
            Return mtoStringOverride
        End Get
        Set(value As String)
            mtoStringOverride = value
        End Set
    End Property
    ''' <summary>
    ''' A set override is returned as is. Otherwise the form is `source' -&gt; `destination', and a
    ''' missing side is left empty, as in `a.txt' -&gt; `'; with neither side set, Object.ToString
    ''' gives the type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s, d As String
        s = Nothing : d = Nothing
        If Me.ToStringOverride IsNot Nothing Then Return Me.ToStringOverride
        If Not Me.Source Is Nothing Then
            s = Me.Source.ToString()
        End If
        If Not Me.Destination Is Nothing Then
            d = Me.Destination.ToString()
        End If
        If Not s Is Nothing Or Not d Is Nothing Then
            Return "`" & s & "' -> `" & d & "'"
        End If
        Return MyBase.ToString
    End Function

    ''' <summary>
    ''' Existence is checked with refresh, so each call reads the disk. A file destination that
    ''' exists is a broken rule only when the effective Overwrite is False.
    ''' </summary>
    Public ReadOnly Property BrokenRules As System.Collections.ArrayList Implements IBreakable.BrokenRules
        Get
            Dim a As New ArrayList

            If Me.Source Is Nothing Then
                a.Add("Source is null for CopyJob")
            Else
                If Not Me.Source.Exists(True) Then
                    a.Add("Source doesn't exist so it can't be copied: " & Me.Source.ToString)
                End If
            End If

            If Me.Destination Is Nothing Then
                a.Add("Destination is null for CopyJob")
            Else
                If Me.Destination.IsFile Then
                    If Not Me.Overwrite And Me.Destination.Exists(True) Then
                        a.Add("Destination file already exist and cannot be overwritten: " & Me.Destination.FullName)
                    End If
                End If
            End If

            Return a
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean Implements IBreakable.IsValid
        Get
            Return BrokenRules.Count = 0
        End Get
    End Property
End Class
End Namespace
