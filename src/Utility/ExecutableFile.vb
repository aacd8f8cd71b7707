Namespace Utility
    Public Class ExecutableFile : Inherits File

        Public Sub New(ByVal path As String)
            MyBase.New(path)
        End Sub

        Public Sub Run()
            Run(False)
        End Sub

        ''' <summary>
        ''' Quotes the full path so that a path containing spaces stays one token; wait is passed to
        ''' Shell.Execute unchanged.
        ''' </summary>
        Public Sub Run(ByVal wait As Boolean)
            Dim sh As New Shell
            sh.Execute("""" & Me.FullName & """", wait)
        End Sub
        ''' <summary>
        ''' Appends the arguments after one space without quoting, so any argument containing spaces
        ''' must already be quoted by the caller.
        ''' </summary>
        Public Sub Run(ByVal arguments As String, ByVal wait As Boolean)
            Dim sh As New Shell
            Dim cmd As String = """" & Me.FullName & """" & " " & arguments
            sh.Execute(cmd, wait)
        End Sub

    End Class
End Namespace
