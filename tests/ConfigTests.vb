Imports System.Reflection

Public Class ConfigTests

    <Fact>
    Public Sub EmbeddedConfigLoadsAndIsValid()
        Dim cfg As New Config(GetType(frmMain).Assembly, "BELVONO.MMUpdateFix.conf.txt")
        ' Errors is passed as the assertion's message, so a failing run shows every error text the
        ' config reported.
        Assert.True(cfg.IsValid, cfg.Errors)
        Assert.Equal("1", cfg.Query("Instances/SOSHOME80/SOSCatalogs/SOSHOME2013/maincat"))
        Assert.Equal("soshome", cfg.Query("Instances/SOSHOME80/SOSCatalogs/SOSHOME2013/sosuid"))
    End Sub

    <Fact>
    Public Sub LeadingSpaceAndIndentationJumpAreReportedWithLineNumbers()
        Dim cfg As New Config(Assembly.GetExecutingAssembly, "bad-conf.txt")
        Assert.False(cfg.IsValid)
        ' Each expected message is followed by vbCrLf, the last one too, so Errors ends with a
        ' line break.
        Assert.Equal("Leading space(s) detected at line 3" & vbCrLf & "Indentation seems incorrect at line 4" & vbCrLf, cfg.Errors)
    End Sub

End Class
