' Manages a server login through the instance's Master catalog. Exists counts matching rows in
' syslogins. Drop runs only when the login exists. Create issues CREATE LOGIN with the given
' password, the default catalog, us_english, expiration checks off and policy checks on. Recreate
' drops and then creates, so the password can be reset even when no login existed yet.
Imports System.Data.SqlClient
Namespace Utility
    Public Class SqlLogin
        Sub New(inst As Instance, name As String, defaultCat As Catalog)
            mname = name
            minst = inst
            mdefaultCat = defaultCat
        End Sub

        Public Sub Enable()
            minst.Master.ExecuteNonQuery("alter login " & Name.QuoteName & " enable", True)
        End Sub

        Public Sub Recreate(pwd As String)
            Drop()
            Create(pwd)
        End Sub

        Public Sub Drop()
            ' A missing login is skipped, so dropping twice is harmless.
            If Exists Then minst.Master.ExecuteNonQuery("sp_droplogin @loginame =  '" & Replace(Name, "'", "''") & "'", True)
        End Sub

        Public Sub Create(pwd As String)
            ' Single quotes in the password are doubled. The default catalog name is put inside
            ' brackets as given.
            Dim sql As String = "create login " & Name.QuoteName & " with password='" & Replace(pwd, "'", "''") & "', default_database=[" & _
            mdefaultCat.Name & "], default_language=[us_english], check_expiration=off, check_policy=on"
            minst.Master.ExecuteNonQuery(sql, True)
        End Sub

        Private mname As String
        Private minst As Instance
        Private mdefaultCat As Catalog

        Public ReadOnly Property Name As String
            Get
                Return mname
            End Get
        End Property

        Public ReadOnly Property Exists As Boolean
            Get
                Dim count As Integer = CInt(minst.Master.ExecuteScaler("select count(*) from syslogins where name = '" & Replace(Name, "'", "''") & "'"))
                ' Only an exact count of one counts as existing.
                Return count = 1
            End Get
        End Property
    End Class
End Namespace
