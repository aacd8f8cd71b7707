Namespace Utility
    ''' <summary>
    ''' A named SQL script, as Catalog.MigrationScripts lists them.
    ''' </summary>
    Public Class Script
        Public Name As String
        Public Body As String
    End Class
End Namespace
