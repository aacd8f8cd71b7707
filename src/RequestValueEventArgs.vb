''' <summary>
''' Handlers fill Value with the requested value, or set Cancel.
''' </summary>
Public Class RequestValueEventArgs
    Inherits System.EventArgs

    Public Value As Object
    Public Cancel As Boolean = False

End Class
