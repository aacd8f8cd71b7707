Imports System.IO
Imports System.IO.Compression
Imports System.Reflection

Namespace Utility
    Public Class Util

        ''' <summary>
        ''' Escapes a value for use inside a SQL string literal: O'Neil becomes O''Neil.
        ''' </summary>
        Public Shared Function esc(ByVal str As String) As String
            Return Replace(str, "'", "''")
        End Function

        ''' <summary>
        ''' A file name less its extension: school-update2007-2008.gz gives school-update2007-2008.
        ''' </summary>
        Public Shared Function RemoveExtention(ByVal name As String) As String
            Return Path.GetFileNameWithoutExtension(name)
        End Function

        ''' <summary>
        ''' The text of a resource embedded in this assembly under the root namespace, in folder
        ''' (empty for none). With decompress, a .gz resource is unzipped.
        ''' </summary>
        Public Shared Function GetResourceContents(ByVal name As String, ByVal folder As String, ByVal decompress As Boolean) As String
            Dim location As String = "BELVONO.MMUpdateFix." & If(folder = "", "", folder & ".") & name
            Dim s As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(location)
            If decompress AndAlso name.EndsWith(".gz", StringComparison.OrdinalIgnoreCase) Then
                s = New GZipStream(s, CompressionMode.Decompress)
            End If
            Using sr As New StreamReader(s)
                Return sr.ReadToEnd
            End Using
        End Function
    End Class
End Namespace
