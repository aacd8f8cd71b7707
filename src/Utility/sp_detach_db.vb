' Detaches a catalog by name. Exec builds the command and runs it through the catalog's Master,
' with any single quotes in the name doubled inside the literal.
Namespace Utility
Public Class sp_detach_db
	Inherits DBCommand
	Private mcatName As String

	Public Sub New(ByVal catName As String)
		mcatName = catName
	End Sub

	Public Overloads Shared Function Exec(ByVal cat As Catalog) As sp_detach_db
		Dim sp_detach As New sp_detach_db(cat.Name)

		sp_detach.Execute(cat.Master)

		Return sp_detach
	End Function

	Protected Overrides ReadOnly Property ExceptionOccured() As Boolean
		Get
			' Any non-empty output row counts as an error.
			Return moutput.Count > 0
		End Get
	End Property

	Public Overrides ReadOnly Property SQL() As String
		Get
			Return "exec sp_detach_db @dbname = '" & QuoteLiteral(mcatName) & "'"
		End Get
	End Property
End Class
End Namespace
