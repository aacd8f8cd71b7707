Imports System.Text

Namespace Utility
''' <summary>
''' Represents an xp_cmdshell DBCommand.  Example: xp_cmdshell.Exec(catalog, "echo hello")
''' </summary>
''' <remarks></remarks>
Public Class xp_cmdshell
	Inherits DBCommand
	Public mcmd As String
	''' <summary>
	''' Exact substrings that make command output acceptable; used by ExceptionOccured.
	''' </summary>
	Private allowableSubstrings As New ArrayList

	Public Sub New(ByVal cmd As String)
		mcmd = cmd
	End Sub

	''' <summary>
	''' Because there is no PowerShell 1.0 on Windows 2003, and 2008 server core, PowerShell 'errors' and returns exit status codes that may be perfectly fine.  This enables you to allow substrings in the output to not trigger an exception.
	''' </summary>
	''' <param name="s">The exact substring match you would like to consider acceptable.</param>
	''' <remarks></remarks>
	Public Sub AllowSubstringInOutput(ByVal s As String)
		allowableSubstrings.Add(s)
	End Sub

	Public Sub AllowSubstringInOutput(ByVal ParamArray strs() As String)
		Dim s As String

		For Each s In strs
			AllowSubstringInOutput(s)
		Next
	End Sub

	''' <summary>
	''' Fails when any output row exists and none contains an allowed substring. With no allowed
	''' substrings, any output at all is a failure.
	''' </summary>
	Protected Overrides ReadOnly Property ExceptionOccured() As Boolean
		Get
			Return moutput.Count > 0 And Not Me.DoesOutputContain(Me.allowableSubstrings)
		End Get
	End Property

	''' <summary>
	''' Executes DBCommand and disables xp_cmdshell when done
	''' </summary>
	''' <param name="cat"></param>
	''' <remarks></remarks>
	Public Overrides Sub Execute(ByVal cat As Catalog)
		Try
			MyBase.Execute(cat)
			If Me.ExceptionOccured Then Throw GetNewException()
		Finally
			' Runs even when the command or the output check throws, so xp_cmdshell is left turned
			' off whatever its setting was before.
			Dim sb As New StringBuilder
			With sb
				.AppendLine("sp_configure 'xp_cmdshell', 0;")
				.AppendLine("go")
				.AppendLine("reconfigure;")
			End With
			cat.ExecuteNonQuery(sb.ToString, True)
		End Try
	End Sub

    ''' <summary>
    ''' Returns the SQL to be executed.  Includes directions to turn on/off xp_cmdshell
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property SQL() As String
        Get
            Dim sb As New StringBuilder
            With sb
				' xp_cmdshell is an advanced option and can only be changed once show advanced
				' options is on; each reconfigure applies the change before it.
				.AppendLine("sp_configure 'show advanced options', 1;")
				.AppendLine("reconfigure;")
				.AppendLine("exec sp_configure 'xp_cmdshell', 1")
				.AppendLine("reconfigure;")
				' The command's output rows become the output checked in ExceptionOccured.
				.AppendLine("exec xp_cmdshell '" & QuoteLiteral(Me.mcmd) & "'")
			End With
            Return sb.ToString
        End Get
    End Property

    ''' <summary>
    ''' Executes the cmd against the sql server on a database for that user account.
    ''' </summary>
    ''' <param name="catalog"></param>
	''' <param name="cmd"></param>
	''' <remarks>This is often performed against the master database</remarks>
    Public Shared Sub Exec(ByVal catalog As Catalog, ByVal cmd As String)
        Dim shellCmd As New xp_cmdshell(cmd)

		shellCmd.Execute(catalog)
    End Sub
End Class
End Namespace
