' Represents one database role for a SqlUser. Add runs sp_addrolemember in the user's catalog with
' single quotes doubled in both names.
Imports BELVONO.MMUpdateFix.Utility
Namespace Utility
    Public Class Role

        Private muser As SqlUser
        Private mname As String
        Sub New(name As String, user As SqlUser)
            muser = user
            mname = name
        End Sub

        Public Sub Add()
            muser.Catalog.ExecuteNonQuery("exec sp_addrolemember '" & Replace(Name, "'", "''") & "', '" & Replace(muser.Name, "'", "''") & "'", True)
        End Sub
        Public ReadOnly Property Name As String
            Get
                ' Lowercased so that Roles.Contains matches case-insensitively.
                Return mname.ToLower
            End Get
        End Property
    End Class
End Namespace
