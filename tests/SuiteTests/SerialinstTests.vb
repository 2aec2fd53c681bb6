Public Class SerialinstTests

    <Fact>
    Public Sub UnknownModeIsRefusedAndNothingRuns()
        Dim exe As String = Path.Combine(BuiltDir("001_serialinst"), "serialinst.exe")
        Dim output As String = RunMono(exe, "bogus", Nothing)
        Assert.Equal("bogus - not supported", output.Trim())
    End Sub

End Class
