Namespace Utility
    ''' <summary>
    ''' Log entries in the order they were added, each kept as level and message and also written
    ''' to the debug output.
    ''' </summary>
    Public Class LogEntries
        Inherits CollectionBase

        Public Sub AddDebug(ByVal msg As String)
            Add("DEBUG", msg)
        End Sub

        Public Sub AddWarn(ByVal msg As String)
            Add("WARN", msg)
        End Sub

        Public Sub AddErr(ByVal msg As String)
            Add("ERROR", msg)
        End Sub

        Private Sub Add(ByVal level As String, ByVal msg As String)
            List.Add(New DictionaryEntry(level, msg))
            Debug.WriteLine(level & ": " & msg)
        End Sub
    End Class
End Namespace
