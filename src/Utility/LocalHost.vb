Namespace Utility
    ''' <summary>
    ''' The computer this program runs on.
    ''' </summary>
    Public Class LocalHost
        Private Shared mInstance As LocalHost = Nothing

        ''' <summary>
        ''' Creates the one shared instance on first use and returns that same object afterwards.
        ''' </summary>
        Public Shared Function GetInstance() As LocalHost
            If mInstance Is Nothing Then mInstance = New LocalHost
            Return mInstance
        End Function

        Public ReadOnly Property Is64Bit() As Boolean
            Get
                ' True on 64-bit Windows even when this process itself runs as 32-bit.
                Return Environment.Is64BitOperatingSystem
            End Get
        End Property

        Public ReadOnly Property ProgramFilesFolder() As Folder
            Get
                ' In a 32-bit process on 64-bit Windows this is the x86 Program Files folder, not
                ' the 64-bit one.
                Return New Folder(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))
            End Get
        End Property

        Public ReadOnly Property ApplicationDataFolder() As Folder
            Get
                ' The current user's roaming application data folder.
                Return New Folder(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
            End Get
        End Property
    End Class
End Namespace
