Namespace Utility
    ''' <summary>
    ''' Runs a command line, a program followed by its arguments, as a process.
    ''' </summary>
    Public Class Shell
        Public Sub Execute(ByVal commandLine As String, ByVal wait As Boolean)
            Interaction.Shell(commandLine, AppWinStyle.NormalFocus, wait)
        End Sub

        Public Shared Sub Exec(ByVal commandLine As String)
            Call New Shell().Execute(commandLine, True)
        End Sub
    End Class
End Namespace
