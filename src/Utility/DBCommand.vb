Namespace Utility
''' <summary>
''' Classes that derive from this class provide the ability to encapsulate SQL into the object.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class DBCommand
	Implements IBreakable
	''' <summary>
	''' First column of each non-blank row from the last Execute; Nothing before the first Execute,
	''' so Output and DoesOutputContain need a prior Execute.
	''' </summary>
	Protected moutput As ArrayList

	''' <summary>
	''' Returns the sql to be executed.
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public Overridable ReadOnly Property SQL() As String
		Get
			Return ""
		End Get
	End Property

	''' <summary>
	''' Executes the dbcommand against the supplied catalog
	''' </summary>
	''' <param name="cat"></param>
	''' <remarks></remarks>
	Public Overridable Sub Execute(ByVal cat As Catalog)
		Dim dr As SqlClient.SqlDataReader

		' Reset before validation, so a rejected command leaves empty output rather than the
		' previous run's.
		moutput = New ArrayList
		If Not IsValid Then Throw New BrokenRuleException("Can't execute query", Me)
		Try
			' Only the first result set is read.
			dr = cat.ExecuteReader(SQL)

			Do While dr.Read
				If IsDBNull(dr(0)) Or dr(0).ToString.Trim = "" Then Continue Do
				moutput.Add(dr(0).ToString)
			Loop

		Finally
			' Closed in Finally so the reader is released even when the SQL fails.
			cat.CloseReader()
		End Try
	End Sub

	Public ReadOnly Property Output() As String
		Get
			Dim strBuff As String = "", strLine As String

			For Each strLine In moutput
				strBuff &= strLine & vbCrLf
			Next

			Return strBuff
		End Get
	End Property

	''' <summary>
	''' Returns true if any item in the collection is contained within the output
	''' </summary>
	''' <param name="searchFor"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function DoesOutputContain(ByVal searchFor As ICollection) As Boolean
		' True on the first item found; an empty collection gives False.
		Dim strItem As String
		For Each strItem In searchFor
			If DoesOutputContain(strItem) Then Return True
		Next
		Return False
	End Function

	Public Function DoesOutputContain(ByVal searchFor As String) As Boolean
		Dim strLine As String

		For Each strLine In moutput
			' Case-sensitive substring match.
			If strLine.Contains(searchFor) Then Return True
		Next
		Return False
	End Function

	Protected Overridable ReadOnly Property ExceptionOccured() As Boolean
		Get
			Return False
		End Get
	End Property

	Protected Overridable Function GetNewException() As DbCommandException
		Dim strMessage As String
		Dim strLine As String

		strMessage = "Error running command " & Me.GetType.ToString & vbCrLf
		For Each strLine In moutput
			strMessage &= strLine & vbCrLf
		Next

		Return New DbCommandException(strMessage)
	End Function

	Public Overridable ReadOnly Property BrokenRules() As System.Collections.ArrayList Implements IBreakable.BrokenRules
		Get
			Return New ArrayList
		End Get
	End Property

	Public Overridable ReadOnly Property IsValid() As Boolean Implements IBreakable.IsValid
		Get
			Return BrokenRules.Count = 0
		End Get
	End Property

	''' <summary>
	''' Returns the name as a bracketed SQL identifier
	''' </summary>
	Protected Shared Function QuoteName(ByVal name As String) As String
		' "a]b" becomes "[a]]b]".
		Return "[" & Replace(name, "]", "]]") & "]"
	End Function

	''' <summary>
	''' Returns the value with single quotes doubled, for use inside a SQL string literal
	''' </summary>
	Protected Shared Function QuoteLiteral(ByVal value As String) As String
		' "O'Hara" becomes "O''Hara"; the caller adds the surrounding quotes.
		Return Replace(value, "'", "''")
	End Function

End Class
End Namespace
