Imports System.IO
Imports System.Reflection

Namespace Utility
''' <summary>
''' Represents a sub set of nodes and values to which you can point to and deference
''' </summary>
''' <remarks>During class creation, comment lines are removed.</remarks>
Public Class Config
    ''' <summary>
    ''' Config text without comments, one node per line; leading tabs mark nesting, and a child's
    ''' lines carry one tab less than in its parent.
    ''' </summary>
    Private mstrText As String
    Private mstrName As String
    Private mblnIsRoot As Boolean
    Private masm As Assembly
    Private mlocation As String = Nothing

	''' <summary>
	''' Default constructor for a 'root' Config since it has no parents
	''' </summary>
	''' <remarks>Default constructor called root impiles default behavior</remarks>
	Public Sub New()
		Me.New(Assembly.GetExecutingAssembly, "BELVONO.Framework.Core.conf.txt")
	End Sub

    ''' <summary>
    ''' Stores fields and loads no text; a child config built here gets its lines through Append.
    ''' </summary>
    Public Sub New(ByVal blnIsRoot As Boolean, ByVal asm As Assembly, ByVal location As String)
        MyBase.New()
        mblnIsRoot = blnIsRoot
		masm = asm
		mlocation = location
    End Sub

    ''' <summary>
    ''' Initilizes the configuration system.  This can't work without this being called.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal asm As Assembly, ByVal location As String)
        Me.New(True, asm, location)
        If Not mblnIsRoot Then Throw New InvalidOperationException("Init() can't be called in non-root Config")
        ' Comments are stripped at once, so every lookup below sees text without '#' parts.
        mstrText = New Resource("conf.txt", Assembly, Location).Content
        StripComments()
        Name = "root"
    End Sub

	''' <summary>
	''' Get the assembly that this config data belongs to
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Public ReadOnly Property Assembly() As Assembly
		Get
			Return masm
		End Get
	End Property

    Public ReadOnly Property Location() As String
        Get
            Return mlocation
        End Get
    End Property

    Public Property Name() As String
        Get
            Return mstrName
        End Get
        Set(ByVal Value As String)
            mstrName = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the text that was specified during construction
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Text() As String
        Get
            Return mstrText
        End Get
    End Property

    ''' <summary>
    ''' Cuts each line at its first '#': "key=a#b" keeps "key=a", so a '#' inside a value is lost.
    ''' Emptied lines stay, which keeps the line numbers in Errors true to the file. Running it
    ''' again changes nothing, which lets Errors call it on already stripped text.
    ''' </summary>
    Private Sub StripComments()
        Dim strLine As String
        Dim strRet As String = ""
        Dim ch As String

        Using sr As New StringReader(mstrText)
            Do
                strLine = sr.ReadLine
                If strLine Is Nothing Then Exit Do

                For Each ch In strLine
                    If ch = "#" Then
                        Exit For
                    Else
                        strRet &= ch
                    End If
                Next

                strRet &= vbCrLf
            Loop
        End Using

        mstrText = strRet
    End Sub

    ''' <summary>
    ''' Returns True if the Conf is has no errors
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return Errors.Length = 0
        End Get
    End Property

    ''' <summary>
    ''' Returns the validation errors, if any.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Errors() As String
        Get
            Dim strErrors As String = ""
            Dim strLine As String = ""
            Dim intLineNum As Integer = 0
            Dim intIndentLast As Integer = -1, intIndent As Integer
            Dim ch As Char

            '' Make sure all conf data is loaded from file
            If mstrText.Length = 0 Then Throw New InvalidOperationException("Can't validate before load")

            '' remove comment lines, not to be validated
            StripComments()

            '' Make sure all lines do not start with a space
            '' make sure all indents go no faster than one tab at a time
            Using sr As New StringReader(mstrText)
                Do
                    strLine = sr.ReadLine
                    If strLine Is Nothing Then Exit Do

                    ' Any space before a line's first letter is reported; tabs are skipped over.
                    For Each ch In strLine
                        If Char.IsLetter(ch) Then
                            Exit For
                        ElseIf ch = " "c Then
                            strErrors &= "Leading space(s) detected at line " & intLineNum + 1 & vbCrLf
                            Exit For
                        End If
                    Next

                    ' The first line is never checked and counts as level 0. Indentation may rise
                    ' by one tab per line but drop by any amount: levels 1 then 3 is reported, 3
                    ' then 0 is not.
                    If intIndentLast <> -1 Then
                        intIndent = GetIndentLevel(strLine)
                        If intIndent - intIndentLast > 1 Then _
                            strErrors &= "Indentation seems incorrect at line " & intLineNum + 1 & vbCrLf
                    End If

                    intIndentLast = intIndent
                    intLineNum += 1
                Loop
            End Using

            Return strErrors
        End Get
    End Property

    ''' <summary>
    ''' Returns a sub configuration based on the name of the child
    ''' </summary>
    ''' <param name="strValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSubConf(ByVal strValue As String) As Config
        ' Matches the first top-level line whose trimmed text equals strValue, ignoring case, and
        ' gathers the indented lines under it up to the next top-level line. Blank lines are
        ' skipped and do not end the block. Returns Nothing when no line matches.
        Dim strLine As String
        Dim intIndent As Integer
        Dim cfg As Config = Nothing

        strLine = ""
        intIndent = -1

        Using sr As New StringReader(mstrText)
            Do
                strLine = sr.ReadLine
                If strLine Is Nothing Then Exit Do
                If strLine.Trim.Length = 0 Then Continue Do

                If cfg Is Nothing Then
                    '' We're looking for the name
                    intIndent = GetIndentLevel(strLine)
                    If intIndent > 0 Then Continue Do 'just to speed up the method a little
                    If strLine.Trim.ToLower = strValue.ToLower Then
                        '' We found our sub
                        cfg = New Config(False, Assembly, Location)
                        cfg.Name = strValue
                    End If
                Else
                    '' We're looking for the end of the sub conf, could also be end of conf
                    If GetIndentLevel(strLine) = 0 Then
                        '' We're done (end of sub config, or conf all together)
                        Exit Do
                    Else
                        '' This line must be part of the sub config
                        cfg.Append(strLine)
                    End If
                End If
            Loop
        End Using

        Return cfg
    End Function

    ''' <summary>
    ''' Under this conf, returns the collection of sub confs
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function QuerySubConfs(ByVal strPath As String) As ArrayList
        Dim aSubs As New ArrayList
        Dim cfg As Config
        Dim strLine As String = ""
        Dim cfgParent As Config = QuerySubConf(strPath)

        strPath = FixPath(strPath)

        Using sr As New StringReader(cfgParent.Text)
            Do
                strLine = sr.ReadLine
                If strLine Is Nothing Then Exit Do

                ' Each top-level line is taken as a child name and looked up again by its full
                ' path; strPath must name an existing node.
                If GetIndentLevel(strLine) = 0 Then
                    strLine = strLine.Trim
                    cfg = QuerySubConf(strPath & "/" & strLine)
                    aSubs.Add(cfg)
                End If

            Loop
        End Using

        Return aSubs
    End Function

    ''' <summary>
    ''' "/a/b//" gives "a/b".
    ''' </summary>
    Public Function FixPath(ByVal strPath As String) As String
        If strPath.StartsWith("/") Then strPath = strPath.Substring(1)
        If strPath.EndsWith("/") Then strPath = strPath.TrimEnd("/".ToCharArray)
        Return strPath
    End Function

	''' <summary>
	''' Traces down the conf tree for the specified path.  Do not return the name of the last node.
	''' </summary>
	''' <param name="strPath"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function QuerySubConf(ByVal strPath As String) As Config
		' Descends one level per segment and gives Nothing at the first missing one. An empty path
		' also gives Nothing, not Me, because blank lines never match a name.
		Dim cfg As Config = Me
		Dim astrPath() As String, intIndex As Integer

		strPath = FixPath(strPath)
		astrPath = strPath.Split("/"c)

		'' Trace the path
		For intIndex = 0 To astrPath.Length - 1
			If cfg Is Nothing Then Return Nothing
			cfg = cfg.GetSubConf(astrPath(intIndex))
		Next

		Return cfg
	End Function

	''' <summary>
	''' Returns the single query value for the specified key/value pair
	''' </summary>
	''' <param name="strPath"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function Query(ByVal strPath As String) As String
		' "a/b/key" reads key from the sub config "/a/b"; a single segment reads from this config.
		Dim strParentPath As String = ""
		Dim cfg As Config
		Dim astrPath() As String, intIndex As Integer

		strPath = FixPath(strPath)
		astrPath = strPath.Split("/"c)

		If astrPath.Length > 1 Then
			For intIndex = 0 To astrPath.Length - 2
				strParentPath &= "/" & astrPath(intIndex)
			Next
			cfg = QuerySubConf(strParentPath)
			' A missing parent reads like a missing key.
			If cfg Is Nothing Then Return ""
		Else
			cfg = Me
		End If

		Return cfg.GetValue(astrPath(UBound(astrPath)))
	End Function

	''' <summary>
	''' Only top-level lines holding '=' count; the name left of the first '=' is trimmed and
	''' matched ignoring case, and the first match wins. The value keeps its spaces: "key = v" gives
	''' " v". A missing key gives "".
	''' </summary>
	Private Function GetValue(ByVal strKey As String) As String
		Dim strText() As String = Split(mstrText, vbCrLf)
		Dim strLine As String
		Dim intLoc As Integer
		Dim intIndex As Integer
		Dim strName As String

		For intIndex = 0 To strText.Length - 1
			strLine = strText(intIndex)
			intLoc = strLine.IndexOf("=")

			If intLoc <> -1 AndAlso GetIndentLevel(strLine) = 0 Then
				strName = strLine.Substring(0, intLoc).Trim
				If strName.ToLower = strKey.ToLower Then
					Return strLine.Substring(intLoc + 1)
				End If
			End If
		Next

		Return ""
	End Function

    ''' <summary>
    ''' Returns the list referred to by the specified path
    ''' </summary>
    ''' <param name="strPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function QueryList(ByVal strPath As String) As ArrayList
        ' The path needs a parent segment before the list key.
        Dim strParentPath As String = ""
        Dim astrPath() As String, intIndex As Integer

        strPath = FixPath(strPath)
        astrPath = strPath.Split("/"c)

        For intIndex = 0 To astrPath.Length - 2
            strParentPath &= "/" & astrPath(intIndex)
        Next

        Return QuerySubConf(strParentPath).GetList(astrPath(UBound(astrPath)))
    End Function

    ''' <summary>
    ''' Returns a text list representing the list that follows the key
    ''' </summary>
    ''' <param name="strKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetList(ByVal strKey As String) As ArrayList
        ' The key is a top-level line; its items are the indented lines below it, trimmed, so
        ' deeper levels flatten into one list. Any top-level line ends the list, a blank one
        ' included. An absent key gives an empty list.
        Dim found As Boolean
        Dim intLevel As Integer
        Dim aList As New ArrayList
        Dim strText() As String = Split(mstrText, vbCrLf)
        Dim strLine As String, intIndex As Integer

        For intIndex = 0 To strText.Length - 1
            strLine = strText(intIndex)

            If Not found Then
                '' Looking for the key
                intLevel = GetIndentLevel(strLine)
                If intLevel > 0 Then Continue For
                If strLine.Trim.ToLower = strKey.ToLower Then found = True
            Else
                '' Looking to add
                If GetIndentLevel(strLine) = 0 Then Exit For

                strLine = strLine.Trim
                If strLine <> "" Then
                    aList.Add(strLine.Trim)
                End If
            End If
        Next

        Return aList
    End Function

    ''' <summary>
    ''' Adds a line to the end of the configuration
    ''' </summary>
    ''' <param name="strLine"></param>
    ''' <remarks></remarks>
    Private Sub Append(ByVal strLine As String)
        ' On the first call mstrText is Nothing, which VB compares equal to "", so no leading CRLF
        ' is added.
        If strLine.StartsWith(vbTab) Then strLine = strLine.Substring(1)
        If mstrText <> "" Then mstrText &= vbCrLf
        mstrText &= strLine
    End Sub

    ''' <summary>
    ''' Counts leading tabs only; a line indented with spaces reads as level 0.
    ''' </summary>
    Private Function GetIndentLevel(ByVal strLine As String) As Integer
        Dim intCount As Integer
        Dim ch As Char

        For Each ch In strLine.ToCharArray
            If ch = vbTab Then
                intCount += 1
            Else
                Exit For
            End If
        Next

        Return intCount
    End Function
End Class
End Namespace
