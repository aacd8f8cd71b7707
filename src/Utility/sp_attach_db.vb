Namespace Utility
''' <summary>
''' Represents attaching a database from a single data file, rebuilding its log.
''' </summary>
''' <remarks></remarks>
Public Class sp_attach_single_file_db
	Inherits DBCommand
	Private mcatName As String
	Private mmdf As File
	Private mldf As File

	Public Sub New(ByVal catName As String, ByVal mdf As File)
		mcatName = catName
		mmdf = mdf
	End Sub

	''' <summary>
	''' Performs the attach of the application database from its data file.
	''' </summary>
	''' <param name="cat"></param>
	''' <returns>Returns reference to sp_attach_single_file_db object</returns>
	''' <remarks></remarks>
	Public Overloads Shared Function Exec(ByVal cat As Catalog, ByVal sosdb As InstalledSOSDatabaseApplication) As sp_attach_single_file_db
		' Run through cat.Master, since cat names the database that does not exist until the
		' attach completes.
		Dim attach As New sp_attach_single_file_db(cat.Name, sosdb.MDF)

		attach.Execute(cat.Master)

		Return attach
	End Function

	Public Overrides ReadOnly Property SQL() As String
		Get
			Dim strBuff As String = ""

			With New System.Text.StringBuilder
				' The database name is an identifier and is bracketed; the file path is a string
				' literal.
				.AppendLine("create database " & QuoteName(mcatName))
				.AppendLine("on primary")
				.AppendLine("(filename = '" & QuoteLiteral(mmdf.FullName) & "')")
				' With no log file given, SQL Server builds a new log for the data file.
				If mldf Is Nothing Then
					'Log file is rebuilt
					.AppendLine("for attach_rebuild_log")
				End If

				strBuff = .ToString
			End With

			Return strBuff
		End Get
	End Property

End Class
End Namespace


Namespace Utility
''' <summary>
''' Represents a sp_attach_db command.
''' </summary>
''' <remarks></remarks>
Public Class sp_attach_db
	Inherits DBCommand
    Private mcatName As String
    Private mmdf As File
    Private mldf As File

    Public Sub New(ByVal catName As String, ByVal mdf As File, ByVal ldf As File)
        mcatName = catName
        mmdf = mdf
        mldf = ldf
    End Sub

    ''' <summary>
    ''' Performs the sp_attach_db query against the SQL server
    ''' </summary>
    ''' <param name="cat"></param>
    ''' <param name="sosdb"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Exec(ByVal cat As Catalog, ByVal sosdb As InstalledSOSDatabaseApplication) As sp_attach_db
        ' Needs both the data and the log file of sosdb.
        Dim attach As New sp_attach_db(cat.Name, sosdb.MDF, sosdb.LDF)
        attach.Execute(cat.Master)

        Return attach
    End Function

	''' <summary>
	''' Any non-blank output row counts as a failure.
	''' </summary>
	Protected Overrides ReadOnly Property ExceptionOccured() As Boolean
		Get
			Return moutput.Count > 0
		End Get
	End Property

	''' <summary>
	''' Returns SQL for sp_attach_db
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public Overrides ReadOnly Property SQL() As String
		Get
			Dim strBuff As String = ""

			With New System.Text.StringBuilder
				' All three parameters are string literals, so the name is escaped as a literal,
				' not bracketed.
				.AppendLine("EXEC sp_attach_db @dbname = '" & QuoteLiteral(mcatName) & "', ")
				.AppendLine("@filename1 = '" & QuoteLiteral(mmdf.FullName) & "' , ")
				.AppendLine("@filename2 = '" & QuoteLiteral(mldf.FullName) & "'")

				strBuff = .ToString
			End With

            Return strBuff
		End Get
	End Property


End Class
End Namespace
