Namespace Utility
''' <summary>
''' Handles reading of parameter lines
''' </summary>
''' <remarks></remarks>
Public Class ParameterLine

	''' <summary>
	''' Gets the value for an option if a value exists and the next value does not start with a -
	''' </summary>
	''' <param name="opt">The option you are searching for.</param>
	''' <returns>Returns option value, or otherwise and empty string.</returns>
	''' <remarks>Again, the next value must not start with a - so for example -d and now value= -h would return an empty string.</remarks>
	Public Function GetValueFor(ByVal opt As String) As String
		If Not opt.StartsWith("-") Then opt = "-" & opt		'Ensure that the option starts with - 
		Dim args As String() = System.Environment.GetCommandLineArgs()
		' Matches a whole argument exactly and case-sensitively; the first match is used.
		Dim index As Integer = Array.IndexOf(args, opt)
		Dim val As String
		' A value is returned only when another argument follows and it does not start with "-":
		' "-d -h" gives "" for d.
		If index > -1 And index < args.Length - 1 Then		'Makes sure the option is in the array, and that an option follows it
			val = args(index + 1)
			If Not val.StartsWith("-") Then					'Ensures that the value followint the option 
				Return val.Trim
			Else
				'Leave the option blank
				Return ""
			End If
		Else
			Return ""
		End If
	End Function

	''' <summary>
	''' Checks if the supplied option was part of the command line parameters.
	''' </summary>
	''' <param name="opt">The name of the option you are checking.</param>
	''' <returns>True if the option was found.</returns>
	''' <remarks></remarks>
	Public Function DoesOptionExist(ByVal opt As String) As Boolean
		If Not opt.StartsWith("-") Then opt = "-" & opt		'Ensure that the option starts with - 
		' Exact, case-sensitive match against every argument, the program path included.
		Return Array.IndexOf(System.Environment.GetCommandLineArgs(), opt) <> -1
	End Function

End Class
End Namespace
