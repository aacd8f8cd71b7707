Imports System.IO
Imports System.Reflection

Namespace Utility
    ''' <summary>
    ''' A text resource embedded in an assembly under the manifest name given as location.
    ''' </summary>
    Public Class Resource
        Private mname As String
        Private masm As Assembly
        Private mlocation As String

        Public Sub New(ByVal name As String, ByVal asm As Assembly, ByVal location As String)
            mname = name
            masm = asm
            mlocation = location
        End Sub

        Public ReadOnly Property Content() As String
            Get
                Using sr As New StreamReader(masm.GetManifestResourceStream(mlocation))
                    Return sr.ReadToEnd
                End Using
            End Get
        End Property
    End Class
End Namespace
