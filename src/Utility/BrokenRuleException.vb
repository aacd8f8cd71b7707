Namespace Utility
    ''' <summary>
    ''' Thrown when an IBreakable is used while its rules are broken; the message lists them.
    ''' </summary>
    Public Class BrokenRuleException
        Inherits Exception

        Public Sub New(ByVal message As String, ByVal breakable As IBreakable)
            MyBase.New(message & ":" & vbCrLf & String.Join(vbCrLf, breakable.BrokenRules.ToArray))
        End Sub
    End Class
End Namespace
