Namespace Utility
''' <summary>
''' Represents an exception with the execution of a DBCommand.
''' </summary>
''' <remarks>Usually this means the SQL server did not think the database was 'well with the world'.</remarks>
Public Class DbCommandException
	Inherits System.Exception

	''' <summary>
	''' The message from GetNewException holds the command type and every output line.
	''' </summary>
	Public Sub New(ByVal msg As String)
		MyBase.New(msg)
	End Sub

End Class
End Namespace
