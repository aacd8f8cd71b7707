' Wraps a byte count held in one Long and exposes it in kilobytes, megabytes, gigabytes and
' terabytes. Each unit property is derived from the next smaller one by dividing or multiplying by
' 1024, so every value ends up stored in mbytes. Instances are built from a Long or from text such
' as "1.5 gb", and the operators add and compare instances purely by their byte counts.
Namespace Utility
Public Class ByteSize
	Private mbytes As Long

	''' <summary>
	''' Creates a bytesize object with 0 length
	''' </summary>
	''' <remarks></remarks>
	Sub New()
		Me.New(0L)
	End Sub

	''' <summary>
	''' Creates a bytesize object with the specified size in bytes
	''' </summary>
	''' <param name="bytes"></param>
	''' <remarks></remarks>
	Sub New(ByVal bytes As Long)
		Me.Bytes = bytes
	End Sub

	''' <summary>
	''' Creates a bytesize object from the string format.  '1.5 gb', '0 b'
	''' </summary>
	''' <param name="expr"></param>
	''' <remarks>MB, GB, TB if not 'b' must be followed by a space.</remarks>
	Sub New(ByVal expr As String)
		Dim astrTokens() As String, strUnit As String = "", strNumber As String

		' The text is lowercased and trimmed, then split on whitespace; the first token is the
		' number and the second, if any, is the unit, so "1.5 GB" yields "1.5" and "gb". Text with
		' no unit is read as whole bytes.
		expr = expr.ToLower.Trim
		astrTokens = expr.Split()

		strNumber = astrTokens(0)
		If astrTokens.Length > 1 Then strUnit = astrTokens(1)

		Select Case strUnit
			Case ""
				Me.Bytes = CLng(strNumber)
			Case "kb"
				' Each unit setter scales up through the smaller units: "1.5 gb" sets Gigabytes to
				' 1.5, Megabytes to 1536 and Kilobytes to 1572864, and stores 1610612736 bytes.
				Me.Kilobytes = CDbl(strNumber)
			Case "mb"
				Me.Megabytes = CDbl(strNumber)
			Case "gb"
				Me.Gigabytes = CDbl(strNumber)
			Case "tb"
				Me.Terabytes = CDbl(strNumber)
			Case Else
				Throw New Exception("Invalid unit: " & strUnit)
		End Select
	End Sub

	Public Shared Operator +(ByVal l As ByteSize, ByVal r As ByteSize) As ByteSize
		Return New ByteSize(l.Bytes + r.Bytes)
	End Operator

	Public Shared Operator >(ByVal l As ByteSize, ByVal r As ByteSize) As Boolean
		Return l.Bytes > r.Bytes
	End Operator

	Public Shared Operator <(ByVal l As ByteSize, ByVal r As ByteSize) As Boolean
		Return l.Bytes < r.Bytes
	End Operator

	Public Shared Operator <=(ByVal l As ByteSize, ByVal r As ByteSize) As Boolean
		Return l < r Or l = r
	End Operator

	Public Shared Operator >=(ByVal l As ByteSize, ByVal r As ByteSize) As Boolean
		Return l > r Or l = r
	End Operator

	Public Shared Operator =(ByVal l As ByteSize, ByVal r As ByteSize) As Boolean
		Return l.Bytes = r.Bytes
	End Operator

	Public Shared Operator <>(ByVal l As ByteSize, ByVal r As ByteSize) As Boolean
		Return l.Bytes <> r.Bytes
	End Operator

	Public Shared Function GetInstance(ByVal bytes As Long) As ByteSize
		Return New ByteSize(bytes)
	End Function

	Public Property Bytes() As Long
		Get
			Return mbytes
		End Get
		Set(ByVal Value As Long)
			mbytes = Value
		End Set
	End Property

	Public Property Kilobytes() As Double
		Get
			Return mbytes / 1024.0F
		End Get
		Set(ByVal Value As Double)
			' The Double product is converted to Long when stored, so fractional bytes are
			' rounded.
			mbytes = Value * 1024
		End Set
	End Property

	Public Property Megabytes() As Double
		Get
			Return Kilobytes / 1024
		End Get
		Set(ByVal Value As Double)
			Kilobytes = Value * 1024
		End Set
	End Property

	Public Property Gigabytes() As Double
		Get
			Return Megabytes / 1024
		End Get
		Set(ByVal Value As Double)
			Megabytes = Value * 1024
		End Set
	End Property

	Public Property Terabytes() As Double
		Get
			Return Gigabytes / 1024
		End Get
		Set(ByVal Value As Double)
			Gigabytes = Value * 1024
		End Set
	End Property
End Class
End Namespace
