' Part of the SQL Server stand-in (stubs/SqlServer): the types that the TDS front end and the
' statement engine hand each other. No Windows SQL Server can be had on this machine.

''' <summary>
''' A server error with its number, as SQL Server sends it in an ERROR token.
''' </summary>
Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public ReadOnly Severity As Byte
    Public ReadOnly State As Byte

    Public Sub New(number As Integer, message As String, Optional severity As Byte = 16, Optional state As Byte = 1)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
        Me.State = state
    End Sub
End Class

''' <summary>
''' One column of a result set; Type is GetType(Integer), GetType(Long) or GetType(String).
''' </summary>
Public Class ResultColumn
    Public Name As String
    Public Type As Type

    Public Sub New(name As String, type As Type)
        Me.Name = name
        Me.Type = type
    End Sub
End Class

''' <summary>
''' Rows hold one value per column; Nothing is NULL.
''' </summary>
Public Class ResultSet
    Public ReadOnly Columns As New List(Of ResultColumn)
    Public ReadOnly Rows As New List(Of Object())
End Class

''' <summary>
''' An informational message (severity 10 or less), as sp_configure prints.
''' </summary>
Public Class InfoMessage
    Public Number As Integer
    Public Message As String

    Public Sub New(number As Integer, message As String)
        Me.Number = number
        Me.Message = message
    End Sub
End Class

''' <summary>
''' The "(N rows affected)" of one statement.
''' </summary>
Public Class RowCount
    Public Count As Integer

    Public Sub New(count As Integer)
        Me.Count = count
    End Sub
End Class

''' <summary>
''' One logged-in connection.
''' </summary>
Public Class Session
    Public Login As String
    Public Database As String
End Class
