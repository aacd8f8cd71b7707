Imports System.Globalization
Imports System.Threading

Public Class RulesByteSizeTests

    ''' <summary>
    ''' Units are powers of 1024 and match ignoring case, and the text is trimmed: for example 1.5
    ''' gb gives 1.5 × 1073741824 = 1610612736 bytes.
    ''' </summary>
    <Theory>
    <InlineData("512", 512L)>
    <InlineData(" 2 KB ", 2048L)>
    <InlineData("3 mb", 3145728L)>
    <InlineData("1.5 gb", 1610612736L)>
    <InlineData("1 tb", 1099511627776L)>
    Public Sub TextWithUnitGivesBytes(ByVal text As String, ByVal bytes As Long)
        ' The invariant culture makes 1.5 parse with a dot as the decimal separator. Finally
        ' restores the thread's culture so other tests on this thread keep theirs.
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            Assert.Equal(bytes, New ByteSize(text).Bytes)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub BadUnitOrMissingSpaceThrows()
        Assert.Equal("Invalid unit: b", Assert.Throws(Of Exception)(Function() New ByteSize("1 b")).Message)
        ' A number and unit with no space between them fail with InvalidCastException, not with
        ' the invalid-unit message above.
        Assert.Throws(Of InvalidCastException)(Function() New ByteSize("2gb"))
    End Sub

    <Fact>
    Public Sub UnitsConvertByPowersOf1024()
        Dim s As New ByteSize(3L * 1024 * 1024 * 1024)
        Assert.Equal(3145728.0, s.Kilobytes)
        Assert.Equal(3072.0, s.Megabytes)
        Assert.Equal(3.0, s.Gigabytes)
        Assert.Equal(3.0 / 1024, s.Terabytes)
        s.Terabytes = 2
        Assert.Equal(2L * 1024 * 1024 * 1024 * 1024, s.Bytes)
        ' 0.5 MB is 0.5 × 1048576 = 524288 bytes.
        s.Megabytes = 0.5
        Assert.Equal(524288L, s.Bytes)
        ' 0.0001 KB is 0.1024 bytes, and it is stored as 0, so the setters keep only whole bytes.
        s.Kilobytes = 0.0001
        Assert.Equal(0L, s.Bytes)
    End Sub

    <Fact>
    Public Sub OperatorsCompareBytes()
        Dim k As New ByteSize(1024), k2 As New ByteSize("1 kb"), m As New ByteSize(2048)
        Assert.True(k = k2)
        Assert.False(k = m)
        Assert.True(k <> m)
        Assert.False(k <> k2)
        Assert.True(k < m)
        Assert.False(k < k2)
        Assert.True(m > k)
        Assert.False(k > k2)
        Assert.True(k <= k2 AndAlso k <= m)
        Assert.False(m <= k)
        Assert.True(k >= k2 AndAlso m >= k)
        Assert.False(k >= m)
        Assert.Equal(3072L, (k + m).Bytes)
    End Sub
End Class
