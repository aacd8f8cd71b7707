Imports System.Windows.Forms

Public Class RulesSortTests
    ''' <summary>
    ''' Item with a single string property that Sort can use by name.
    ''' </summary>
    Public Class Item
        Inherits UtilityBusinessBase
        Public Property Label As String
    End Class

    Public Class Items
        Inherits UtilityCollectionBase
        Public Sub New(ByVal ParamArray labels As String())
            For Each l As String In labels
                ' Items go straight into the base class's List.
                List.Add(New Item With {.Label = l})
            Next
        End Sub
        Public Function Labels() As String()
            Return Me.Cast(Of Item).Select(Function(i) i.Label).ToArray
        End Function
    End Class

    <Fact>
    Public Sub NothingSortsLastAscendingAndFirstDescending()
        Dim items As New Items("b", Nothing, "c", "a")
        ' Sort takes the property name as text, and a name that matches no property throws, as the
        ' next test shows.
        items.Sort("Label")
        Assert.Equal({"a", "b", "c", Nothing}, items.Labels)
        items.Sort("Label", SortOrder.Descending)
        Assert.Equal({Nothing, "c", "b", "a"}, items.Labels)
    End Sub

    <Fact>
    Public Sub UnknownSortPropertyThrows()
        Dim items As New Items("a", "b")
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() items.Sort("Nope"))
        ' The message may come wrapped in another exception, so the inner one is checked when
        ' present.
        Assert.Equal("Invalid compare property: Nope", If(ex.InnerException, ex).Message)
    End Sub
End Class

' ParameterLine reads the real command line, which here is the test runner's; the test holds for any.
Public Class RulesParameterLineTests
    <Fact>
    Public Sub OptionsAreFoundWithTheFollowingArgumentAsValue()
        Dim p As New ParameterLine
        Dim absent As String = "absent" & Guid.NewGuid.ToString("N")
        ' A random option name cannot be on the command line, so it gives an empty value and the
        ' option is reported absent.
        Assert.Equal("", p.GetValueFor(absent))
        Assert.False(CBool(p.DoesOptionExist(absent)))
        Dim args As String() = Environment.GetCommandLineArgs
        For i As Integer = 1 To args.Length - 1
            ' Only arguments that start with a dash are checked, and each only at its first
            ' occurrence.
            If Not args(i).StartsWith("-") OrElse Array.IndexOf(args, args(i)) <> i Then Continue For
            Assert.True(CBool(p.DoesOptionExist(args(i))))
            Dim follows As String = If(i + 1 < args.Length, args(i + 1), "-")
            ' The value is the next argument, trimmed. It is empty when that argument is another
            ' option or when the option comes last, which is why "-" is the default.
            Assert.Equal(If(follows.StartsWith("-"), "", follows.Trim), p.GetValueFor(args(i)))
        Next
    End Sub
End Class

' App and File.CurrentExecutable name the running program's file, here the test runner's.
Public Class RulesAppTests
    <Fact>
    Public Sub TheRunningExecutableIsFoundFromAnotherWorkingFolder()
        Dim cwd As String = Environment.CurrentDirectory
        ' The working folder is moved elsewhere, so the executable path cannot come from it.
        ' Finally puts the original folder back.
        Environment.CurrentDirectory = IO.Path.GetTempPath
        Try
            Assert.Equal(Application.ExecutablePath, Utility.File.CurrentExecutable.FullName)
            Assert.True(App.Path.Exists)
            Assert.True(App.Folder.Equals(New Folder(IO.Path.GetDirectoryName(Application.ExecutablePath))))
        Finally
            Environment.CurrentDirectory = cwd
        End Try
    End Sub
End Class
