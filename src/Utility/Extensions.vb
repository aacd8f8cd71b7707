' Adds small extension helpers used across the utility code. They convert DBNull reads to Nothing,
' classify SqlException login failures by error number, wrap a DirectoryInfo in a Folder, and add
' to an ArrayList only when the value is absent. They also pair ArrayList items with their indexes
' and trim whitespace from a StringBuilder in place. The StringBuilder trims change the builder
' they are given rather than a copy.
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.IO

Namespace Utility
    Public Module SqlDataReaderExtension
        <Extension()>
        Public Function SafeGetValue(dr As SqlDataReader, name As String) As Object
            ' Reads the named field twice, once for the DBNull test and once for the value.
            If IsDBNull(dr(name)) Then
                Return Nothing
            End If
            Return dr(name)
        End Function
    End Module


    Public Module SqlExceptionExtensions
        ' 18456: failed for user
        <Extension()>
        Public Function LoginFailedForUser(ex As SqlException) As Boolean
            Return ex.Number = 18456
        End Function

        <Extension()>
        Public Function CannotOpenDatabase_LoginFailedForUser(ex As SqlException) As Boolean
            Return ex.Number = 4060
        End Function

        <Extension()>
        Public Function LoginFailed(ex As SqlException) As Boolean
            ' True when either error number matches. Or evaluates both checks, which only compare
            ' numbers.
            Return ex.CannotOpenDatabase_LoginFailedForUser() _
                Or ex.LoginFailedForUser()
        End Function
    End Module

    Public Module DirectoryInfoExtensions
        <Extension()>
        Public Function ToFolder(d As DirectoryInfo) As Folder
            Return New Folder(d)
        End Function
    End Module

    Public Module ArrayListExtensions
        <Extension()>
        Public Function Add(al As ArrayList, e As Object, addOnlyIfUnique As Boolean) As Integer
            ' Equality uses Contains, that is Equals. With addOnlyIfUnique, a duplicate returns 0, the
            ' same value a first insert at index 0 returns.
            If addOnlyIfUnique AndAlso (al.Contains(e)) Then Return 0
            ' Returns the index ArrayList.Add assigns to the new element.
            Return al.Add(e)
        End Function

        <Extension()>
        Public Function ToEnumerate(al As ArrayList) As ArrayList
            ' Wraps each element in a DictionaryEntry keyed by its index. Example: {"a","b"}
            ' becomes {(0,"a"),(1,"b")}.
            Dim returnVal As New ArrayList
            For i As Integer = 0 To al.Count - 1
                Dim de As New DictionaryEntry()
                de.Key = i
                de.Value = al(i)
                returnVal.Add(de)
            Next
            Return returnVal
        End Function

    End Module

    Public Module StringBuilderExtensions
        ''' <summary>
        ''' RemoveFirst and RemoveLast are plain module routines, not extensions, and serve the
        ''' strip methods below.
        ''' </summary>
        Sub RemoveFirst(sb As Text.StringBuilder, numOfChars As Integer)
            sb.Remove(0, numOfChars)
        End Sub

        Sub RemoveLast(sb As Text.StringBuilder, numOfChars As Integer)
            sb.Remove(sb.Length - numOfChars, numOfChars)
        End Sub
        <Extension()>
        Function Strip(sb As Text.StringBuilder) As Text.StringBuilder
            ' Left strip runs first, then right strip, on the same builder, which is returned for
            ' chaining.
            LStrip(sb)
            RStrip(sb)
            Return sb
        End Function

        <Extension()>
        Sub LStrip(sb As Text.StringBuilder)
            Dim i As Long
            ' After the loop, i is the index of the first non-whitespace character, or the length
            ' when all characters are whitespace, so everything is removed. Example: "  ab" stops
            ' at 2 and removes 2 characters. An empty builder removes 0.
            For i = 0 To sb.Length - 1
                If Not Char.IsWhiteSpace(sb.Chars(i)) Then
                    Exit For
                End If
            Next
            RemoveFirst(sb, i)
        End Sub

        <Extension()>
        Sub RStrip(sb As Text.StringBuilder)
            Dim i As Long
            ' After the loop, i is the last non-whitespace index, or -1 when none is found.
            ' Length-1-i characters are then removed. Example: "ab  " has length 4 and i 1, so 2
            ' are removed. An empty builder removes 0.
            For i = sb.Length - 1 To 0 Step -1
                If Not Char.IsWhiteSpace(sb.Chars(i)) Then
                    Exit For
                End If

            Next
            RemoveLast(sb, sb.Length - 1 - i)
        End Sub

        <Extension()>
        Function HasData(sb As Text.StringBuilder) As Boolean
            ' Whitespace counts as data, so strip first to test for meaningful content.
            Return sb.Length > 0
        End Function

        <Extension()>
        Function IsEmpty(sb As Text.StringBuilder) As Boolean
            Return Not HasData(sb)
        End Function
    End Module
End Namespace
