' Holds a user's database role memberships. The constructor loads them from
' sys.database_role_members, joined twice to sys.database_principals for the role and member
' names, filtered by the user's name. Add keeps names unique case-insensitively and, when asked,
' persists the membership to the database before listing it.
Imports System.Data.SqlClient
Namespace Utility
    Public Class Roles
        Inherits UtilityCollectionBase
        Sub New(user As SqlUser)
            muser = user
            Load()
        End Sub

        Private muser As SqlUser
        Private Sub Load()
            Dim sql As String = ""
            sql &= "select rp.name role, mp.name [user]"
            sql &= "    from sys.database_role_members drm"
            sql &= "        join sys.database_principals rp "
            sql &= "            on (drm.role_principal_id = rp.principal_id)"
            sql &= "    join sys.database_principals mp "
            sql &= "        on (drm.member_principal_id = mp.principal_id) "
            sql &= "where mp.name = @user"
            Dim dr As SqlDataReader
            Try
                ' The user name goes in as a parameter. CloseReader runs in Finally even when
                ' reading fails.
                dr = muser.Catalog.ExecuteReader(sql, New SqlParameter("@user", muser.Name))
                Do While dr.Read
                    ' Loaded roles are added without persist, so no SQL runs for memberships that
                    ' already exist.
                    Add(CStr(dr("role")))
                Loop
            Finally
                muser.Catalog.CloseReader()
            End Try
        End Sub

        Overloads Function Add(role As String) As Role
            Return Add(role, False)
        End Function

        Overloads Function Add(role As String, persist As Boolean) As Role
            Dim returnVal As Role
            ' A role already present returns Nothing and runs no SQL.
            If Contains(role) Then Return Nothing
            returnVal = New Role(role, muser)
            If (persist) Then
                ' Persisting happens before the list insert, so a failing exec leaves the
                ' collection unchanged.
                returnVal.Add()
            End If
            List.Add(returnVal)
            Return returnVal
        End Function

        Function Contains(role As String) As Boolean
            For Each r As Role In Me
                ' Both sides are lowercased. A Nothing role throws here.
                If (r.Name = role.ToLower) Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class
End Namespace
