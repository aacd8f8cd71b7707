' A SqlUser whose required roles are the fixed list from ValidRoles. AddRoles persists membership
' for each role in that list. HasValidRoles is true only when the loaded Roles contain all of
' them. ValidRoles builds a new list on each call.
Imports BELVONO.MMUpdateFix.Utility
Namespace Utility

    Public Class SosSqlUser
        Inherits SqlUser

        Sub New(name As String)
            MyBase.New(name)
        End Sub

        Sub New(cat As Catalog, name As String)
            MyBase.New(cat, name)
        End Sub

        Public Sub AddRoles()
            For Each role As String In ValidRoles
                ' Roles the user already has make Add return Nothing and run no SQL, so calling
                ' this again is harmless.
                Roles.Add(role, True)
            Next
        End Sub
        Public ReadOnly Property HasValidRoles As Boolean
            Get
                For Each role As String In ValidRoles
                    If Not (Roles.Contains(role)) Then
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        Public Shared ReadOnly Property ValidRoles As ArrayList
            Get
                Dim l As New ArrayList
                l.Add("db_owner")
                l.Add("db_backupoperator")
                Return l
            End Get
        End Property
    End Class
End Namespace
