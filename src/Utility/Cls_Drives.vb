Imports System.IO
Imports Microsoft
Imports System.Collections.Generic


Namespace Utility
''' <summary>
''' Collection of Drive objects kept in CollectionBase's untyped List. The shared instance holds
''' only fixed drives, while GetDrives builds a separate collection of every drive.
''' </summary>
Public Class Drives : Inherits CollectionBase


#Region " Singleton as ListOfDrives "

    'private copy for singleton 
    Private Shared mInstance As Drives

    ''' <summary>
    ''' Creates and loads the collection on the first call only. Every later call returns the same
    ''' object without rescanning, so a drive attached afterwards does not appear.
    ''' </summary>
    Public Shared Function GetInstance() As Drives
        If mInstance Is Nothing Then
            mInstance = New Drives()

            'Fill with default data
            mInstance.Load()
        End If
        Return mInstance
    End Function

    ''' <summary>
    ''' Appends rather than replaces, so calling it again on a filled collection adds each fixed
    ''' drive a second time. Drive letters of any other type, such as CD-ROM, network or removable,
    ''' are skipped.
    ''' </summary>
    Public Sub Load()
        Dim dr As Drive
        For Each drv As String In Directory.GetLogicalDrives()
            dr = New Drive(drv)

            If dr.DriveType = DriveType.Fixed Then
                Me.Add(dr)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns its argument so a caller can add a drive and keep the reference in one expression.
    ''' </summary>
    Public Function Add(ByVal dr As Drive) As Drive
        List.Add(dr)
        Return dr
    End Function

#End Region

#Region " Get the list of drive info "

    ''' <summary>
    ''' Builds a new collection from every drive the system reports, of any type and whether ready
    ''' or not, and leaves the shared instance untouched.
    ''' </summary>
    Public Shared Function GetDrives() As Drives
        Dim dl As New Drives
        For Each d As DriveInfo In DriveInfo.GetDrives()
            dl.Add(New Drive(d))
        Next
        Return dl
    End Function

#End Region

End Class

Public Class Drive
#Region " Constructors "
    ''' <summary>
    ''' Uses the root of the directory, so "C:\data\logs" yields the drive "C:\".
    ''' </summary>
    Public Sub New(ByVal dir As DirectoryInfo)
        Me.New(dir.Root.FullName)
    End Sub
    Public Sub New(ByVal dr As DriveInfo)
        mDriveInfo = dr
    End Sub
    Public Sub New(ByVal dir As Folder)
        Me.New(dir.DriveLetter)
    End Sub
    ''' <summary>
    ''' DriveInfo rejects a name that is not a drive letter or drive root with an ArgumentException.
    ''' </summary>
    Public Sub New(ByVal driveName As String)
        Me.New(New DriveInfo(driveName))
    End Sub
#End Region

    Public ReadOnly Property DriveType() As System.IO.DriveType
        Get
            Return mDriveInfo.DriveType
        End Get
    End Property

#Region " The SOS Cd is a RAM drive, so look for all Ram drives for the one. "
    Public Shared Function GetSOS_CDDrive() As Drive
        For Each drv As String In Directory.GetLogicalDrives()
            Dim dr As New Drive(drv)
        Next

        Return Nothing
    End Function
    Public ReadOnly Property IsCDRom() As Boolean
        Get
            Return DriveType = DriveType.CDRom
        End Get
    End Property
    Public ReadOnly Property IsFixedDisk() As Boolean
        Get
            Return DriveType = DriveType.Fixed
        End Get
    End Property
    Public ReadOnly Property IsNetworkDrive() As Boolean
        Get
            Return DriveType = DriveType.Network
        End Get
    End Property

    Public ReadOnly Property ContainsNoRootDirectory() As Boolean
        Get
            Return DriveType = DriveType.NoRootDirectory
        End Get
    End Property

    Public ReadOnly Property IsRamDisk() As Boolean
        Get
            Return DriveType = DriveType.Ram
        End Get
    End Property

    Public ReadOnly Property IsRemovable() As Boolean
        Get
            Return DriveType = DriveType.Removable
        End Get
    End Property
    Public ReadOnly Property IsDriveTypeUnknown() As Boolean
        Get
            Return DriveType = DriveType.Unknown
        End Get
    End Property

#End Region

    Public ReadOnly Property IsReady() As Boolean
        Get
            Return mDriveInfo.IsReady
        End Get
    End Property

    ''' <summary>
    ''' DriveInfo throws IOException for a drive that is not ready, so check IsReady first on
    ''' removable or CD drives; the label comes back uppercased.
    ''' </summary>
    Public ReadOnly Property VolumeLabel() As String
        Get
            Return DriveInfo.VolumeLabel.ToUpper()
        End Get
    End Property

    ''' <summary>
    ''' Builds a Folder at the drive's root path, for example "C:\".
    ''' </summary>
    Public ReadOnly Property RootFolder() As Utility.Folder
        Get
            Return New Utility.Folder(Name)
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return mDriveInfo.Name
        End Get
    End Property
    Public ReadOnly Property TotalFreeSpace() As Long
        Get
            Return mDriveInfo.TotalFreeSpace
        End Get
    End Property
    ''' <summary>
    ''' Rounds the same way as TotalFreeSpaceGB, so 1.5 MB free reads as 2.
    ''' </summary>
    Public ReadOnly Property TotalFreeSpaceMB() As Integer
        Get
            Return mDriveInfo.TotalFreeSpace / MB
        End Get
    End Property
    ''' <summary>
    ''' VB's / yields a Double, which the Integer result rounds to the nearest even number instead
    ''' of truncating. For example, 1,610,612,736 free bytes is 1.5 GB and reads as 2, and 2.5 GB
    ''' also reads as 2.
    ''' </summary>
    Public ReadOnly Property TotalFreeSpaceGB() As Integer
        Get
            Return mDriveInfo.TotalFreeSpace / GB
        End Get
    End Property
    Public ReadOnly Property TotalSize() As Long
        Get
            Return mDriveInfo.TotalSize
        End Get
    End Property
    Public ReadOnly Property TotalSizeGB() As Integer
        Get
            Return mDriveInfo.TotalSize / GB
        End Get
    End Property

    Public ReadOnly Property DriveInfo() As DriveInfo
        Get
            Return mDriveInfo
        End Get
    End Property

    Private mDriveInfo As System.IO.DriveInfo
    ''' <summary>
    ''' 1,073,741,824 bytes, which still fits in an Integer.
    ''' </summary>
    Private Const GB As Integer = 1024 * 1024 * 1024
    Private Const MB As Integer = 1024 * 1024
End Class
End Namespace
