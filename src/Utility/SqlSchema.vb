' Refers to a named schema in a catalog, checks that it exists with a parameterized count over
' sys.schemas, and drops it only when that count is exactly one.
Imports System.Data.SqlClient

Namespace Utility
Public Class SqlSchema
	Private mname As String
	Private mcat As Catalog

	Public Sub New(ByVal cat As Catalog, ByVal name As String)
		mname = name
		mcat = cat
	End Sub

	Public Sub Drop()
		If Exists Then
			' Brackets the name and doubles any ] inside it.
			mcat.ExecuteNonQuery("drop schema " & "[" & Replace(Name, "]", "]]") & "]", True)
		End If
	End Sub

	Public ReadOnly Property Name() As String
		Get
			Return mname
		End Get
	End Property

	Public ReadOnly Property Exists() As Boolean
		Get
			Dim count As Integer = mcat.ExecuteScaler("select count(*) from sys.schemas where name = @name", New SqlParameter("@name", CObj(Name)))
			Return count = 1
		End Get
	End Property
End Class
End Namespace
