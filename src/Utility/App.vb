Namespace Utility
    Public Class App

        Public Shared ReadOnly Property Path() As ExecutableFile
            Get
                ' The full path of the running executable, for example C:\Program Files\app\app.exe.
                Return New ExecutableFile(Application.ExecutablePath())
            End Get
        End Property

        Public Shared ReadOnly Property Folder() As Folder
            Get
                Return Path.Parent
            End Get
        End Property

    End Class
End Namespace
