''' <summary>
''' Shows an exception's message to the user in a message box over the window.
''' </summary>
Public Class ExceptionUI
    Private Shared mInstance As ExceptionUI = Nothing

    Public Shared Function GetInstance() As ExceptionUI
        If mInstance Is Nothing Then mInstance = New ExceptionUI
        Return mInstance
    End Function

    Public Sub Show(ByVal owner As IWin32Window, ByVal ex As Exception)
        MessageBox.Show(owner, ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Class
