''' <summary>
''' serialinst run as a process, with the installer stand-ins beside it and a splitter state file
''' of the test's own.
''' </summary>
Public Class SerialinstTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own empty temporary state
    ''' file.
    ''' </summary>
    Private ReadOnly statePath As String = Path.GetTempFileName()

    Private Function Run(mode As String) As String
        Dim exe As String = Path.Combine(BuiltDir("serialinst"), "serialinst.exe")
        ' The environment variable points serialinst at this test's state file instead of any
        ' shared one.
        Return RunMono(exe, mode, New Dictionary(Of String, String) From {{"SERIAL_SPLITTER_STATE", statePath}})
    End Function

    Private Function State() As String
        ' Line endings are turned into LF so the asserts compare the same text whatever endings
        ' the file was written with.
        Return File.ReadAllText(statePath).Replace(vbCrLf, vbLf)
    End Function

    <Fact>
    Public Sub UnknownModeIsRefusedAndNothingRuns()
        Dim output As String = Run("bogus")
        Assert.Equal("bogus - not supported", output.Trim())
        ' Refusing the mode leaves the state file as it was created, which is empty.
        Assert.Equal("", State())
    End Sub

    <Fact>
    Public Sub InstallRunsTheInstallersInOrderThenBuildsTheBundle()
        File.WriteAllText(statePath, "real COM22" & vbLf)
        Dim output As String = Run("install")
        Dim steps As String() = {"vspdxp_install.exe", "ss_install.exe", "service_sspliter.exe REG", "service_sspliter.exe install",
                                 "service_sspliter.exe enable", "New bundle 'LiveCloud COM Ports' was added", "Complete."}
        ' Each step is searched for only after the previous match; IndexOf gives -1 when a step is
        ' missing, which never passes the check.
        Dim at As Integer = -1
        For Each s As String In steps
            Dim nextAt As Integer = output.IndexOf(s, at + 1, StringComparison.Ordinal)
            Assert.True(nextAt > at, s & " missing or out of order in:" & vbLf & output)
            at = nextAt
        Next
        ' The existing "real COM22" line stays first and the new bundle is added after it, using
        ' COM21 and COM22.
        Assert.Equal("real COM22" & vbLf & "bundle LiveCloud COM Ports" & vbLf & "port 0 2 COM21" & vbLf & "port 1 1 COM22" & vbLf &
                     "main 0 COM21" & vbLf & "main 1 COM22" & vbLf, State())
    End Sub

    <Fact>
    Public Sub InstallSkipsNamesThatAnotherBundleHolds()
        File.WriteAllText(statePath, "bundle Other" & vbLf & "port 1 2 COM21" & vbLf)
        Run("install")
        ' Bundle Other holds COM21, so the new bundle moves on to COM22 and COM23; EndsWith is
        ' used because Other's lines stay in front.
        Assert.EndsWith("bundle LiveCloud COM Ports" & vbLf & "port 0 2 COM22" & vbLf & "port 1 2 COM23" & vbLf &
                        "main 0 COM22" & vbLf & "main 1 COM23" & vbLf, State())
    End Sub

    <Fact>
    Public Sub ResetDeletesTheBundleAndBuildsItAgain()
        ' The old bundle uses COM30 and COM31, and after the reset the numbering begins at COM21
        ' again.
        File.WriteAllText(statePath, "bundle LiveCloud COM Ports" & vbLf & "port 0 2 COM30" & vbLf & "port 1 2 COM31" & vbLf)
        Dim output As String = Run("reset")
        Assert.Contains("Deleted bundle: LiveCloud COM Ports.", output)
        Assert.Contains("New bundle 'LiveCloud COM Ports' was added", output)
        ' The old bundle's names stay reserved while the new one is built.
        Assert.Equal("bundle LiveCloud COM Ports" & vbLf & "port 0 2 COM21" & vbLf & "port 1 2 COM22" & vbLf &
                     "main 0 COM21" & vbLf & "main 1 COM22" & vbLf, State())
    End Sub

    <Fact>
    Public Sub UninstallDeletesTheBundleThenRemovesTheDrivers()
        File.WriteAllText(statePath, "bundle Other" & vbLf & "bundle LiveCloud COM Ports" & vbLf & "port 0 2 COM21" & vbLf)
        Dim output As String = Run("uninstall")
        ' The bundle has to be deleted before the splitter service is disabled.
        Assert.True(output.IndexOf("Deleted bundle") < output.IndexOf("service_sspliter.exe disable"), output)
        Assert.Contains("vspdxp_install.exe /u", output)
        Assert.Contains("ss_install.exe /u", output)
        Assert.EndsWith("Complete.", output.Trim())
        ' Only the LiveCloud bundle and its port line are removed; the Other bundle stays.
        Assert.Equal("bundle Other" & vbLf, State())
    End Sub

End Class
