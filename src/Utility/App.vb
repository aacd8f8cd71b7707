Namespace Utility
    Public Class App

        Public Shared ReadOnly Property Path() As ExecutableFile
            Get
                ' Only the file name of the running executable is kept, for example app.exe.
                Return New ExecutableFile(IO.Path.GetFileName(Application.ExecutablePath()))
            End Get
        End Property

        Public Shared ReadOnly Property Folder() As Folder
            Get
                Return Path.Parent
            End Get
        End Property

    End Class
End Namespace
