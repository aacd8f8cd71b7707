Imports System.Data.SqlClient

Namespace Utility
Public Class SqlUser
	Private mname As String
	''' <summary>
	''' Catalog must be set before any database call; the one-argument constructor leaves it
	''' Nothing.
	''' </summary>
	Private mcat As Catalog = Nothing
	Private mlogin As SqlLogin = Nothing
	Private mroles As Roles = Nothing

	''' <summary>
	''' Creates a user reference (doesn't create a new user)
	''' </summary>
	''' <param name="name">Actual name of user</param>
	''' <remarks></remarks>
	Public Sub New(ByVal name As String)
		mname = name
	End Sub

	''' <summary>
	''' Creates a user reference (doesn't create a new user)
	''' </summary>
	''' <param name="cat">The catalog (database) that the user belongs to</param>
	''' <param name="name">Actual name of user</param>
	''' <remarks></remarks>
	Public Sub New(ByVal cat As Catalog, ByVal name As String)
		Me.New(name)
		mcat = cat
	End Sub

	Public Property Catalog() As Catalog
		Get
			Return mcat
		End Get
		Set(ByVal Value As Catalog)
			mcat = Value
		End Set
	End Property

	''' <summary>
	''' The login that the user is mapped with
	''' </summary>
	''' <value></value>
	''' <remarks>Like sys.server_principals.name (the login name/not the 'display name')</remarks>
	Public Property Login() As SqlLogin
		Get
			' Finds the login whose sid matches the user's. A user without one gives Nothing,
			' which is not cached, so each get queries again; a found login is cached.
			If mlogin Is Nothing Then
				Dim loginName As String
				Dim sql As String = ""

				sql &= "select sp.name "
				sql &= "from sys.server_principals sp "
				sql &= "    join sys.database_principals dp "
				sql &= "        on sp.sid = dp.sid "
				sql &= "where dp.name = @name"
				loginName = mcat.ExecuteScaler(sql, New SqlParameter("@name", CObj(Name)))

				If loginName Is Nothing Then
					Return Nothing
				Else
					mlogin = New SqlLogin(Me.Catalog.Instance, loginName, Me.Catalog)
				End If
			End If

			Return mlogin
		End Get
		Set(ByVal value As SqlLogin)
			Dim sql As String
			' update_one relinks the user to the login; both names are quoted as literals with
			' single quotes doubled.
			sql = "Execute sp_change_users_login 'update_one', '" & Replace(Name, "'", "''") & "', '" & Replace(value.Name, "'", "''") & "'"
			mcat.ExecuteNonQuery(sql, True)
			mlogin = value
		End Set
	End Property

	Public ReadOnly Property Roles() As Roles
		Get
			If mroles Is Nothing Then mroles = New Roles(Me)

			Return mroles
		End Get
	End Property

	Public Sub Recreate(ByVal sqlLogin As SqlLogin, ByVal sqlSchema As SqlSchema)
		' Drop first so the name is free; Drop does nothing when the user is absent.
		Me.Drop()
		Me.Create(sqlLogin, sqlSchema)
	End Sub

	Public Sub Drop()
		If Exists Then mcat.ExecuteNonQuery("drop user " & "[" & Replace(Name, "]", "]]") & "]", True)
	End Sub

	Public Sub Create(ByVal sqlLogin As SqlLogin, ByVal sqlSchema As SqlSchema)
		' Names are bracketed with ']' doubled; the default schema is named after the user.
		mcat.ExecuteNonQuery("create user " & "[" & Replace(Name, "]", "]]") & "]" & " for login " & "[" & Replace(sqlLogin.Name, "]", "]]") & "]" & " with default_schema=" & "[" & Replace(Name, "]", "]]") & "]", True)
	End Sub

	Public ReadOnly Property Name() As String
		Get
			Return mname
		End Get
	End Property

	Public ReadOnly Property Exists() As Boolean
		Get
			' Exactly one match means the user exists.
			Dim count As Integer = mcat.ExecuteScaler("select count(*) from sys.database_principals where name = @name", New SqlParameter("@name", CObj(Name)))

			Return count = 1
		End Get
	End Property
End Class
End Namespace
