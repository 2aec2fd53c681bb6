Imports System.Text.RegularExpressions

''' <summary>
''' daldavo's local commands, daldavo.exe run as a process through its standard input and output.
''' The tests run one at a time: at start daldavo kills every other process named daldavo.
''' </summary>
Public Class DaldavoTests

    ''' <summary>
    ''' Each DaldavoProcess runs from a fresh copy of the build, so exactly one stream log is
    ''' expected. Expect consumes replies in arrival order and moves the ones it passes into Seen,
    ''' so the greeting must be awaited before GetIP-; awaiting GetIP- first would pass over the
    ''' greeting.
    ''' </summary>
    <Fact>
    Public Sub StartReportsItselfAndOpensAStreamLog()
        Using d As New DaldavoProcess()
            Assert.Equal("daldavo-1.0.0.0,unlicensed#", d.Expect("daldavo-"))
            ' The chosen address sits between the first and second dash, and a comma-separated
            ' list follows it. LocalAddress later reads field 1 of this same line.
            Assert.Matches("^GetIP-[0-9.]+-[0-9.,]+#$", d.Expect("GetIP-"))
            Assert.Single(Directory.GetFiles(d.Folder, "stream.*.log"))
        End Using
    End Sub

    <Fact>
    Public Sub SetProtocolTakesOnlyTheKnownProtocols()
        Using d As New DaldavoProcess()
            For Each p As String In {"bridge", "caseview", "Keyboard"}
                ' Without a prefix, Ask waits for a reply that starts with the command's text
                ' before its first dash, here "SetProtocol".
                Assert.Equal("SetProtocol-Success#", d.Ask("SetProtocol-" & p))
            Next
            Assert.Equal("SetProtocol-Failed. Unknown protocol#", d.Ask("SetProtocol-fast"))
            ' The bare command's refusal starts with "Error-", not with "SetProtocol", so the
            ' prefix is given. Without it, Expect would pass over the reply and throw after 15
            ' seconds.
            Assert.Equal("Error-Invalid arguments for SetProtocol.#", d.Ask("SetProtocol", "Error-"))
        End Using
    End Sub

    <Fact>
    Public Sub TheViewerServerTakesViewersWithThePassword()
        Using d As New DaldavoProcess()
            ' The address is read first, from the start-up replies in Seen or by awaiting GetIP-,
            ' so later Expect calls don't have to wade through those replies.
            Dim address As String = d.LocalAddress()
            ' StartLocal needs two comma-separated arguments. The password alone is refused.
            Assert.Equal("StartLocal-Error. Insufficient arguments#", d.Ask("StartLocal-secret"))
            Assert.Equal("StartLocal-Success#", d.Ask("StartLocal-secret,EXP1"))
            ' A viewer greets with "pass_" followed by the password given to StartLocal. A
            ' matching one gets the text asserted below.
            Using v As New Viewer(address, "pass_secret")
                ' For the reply "LocalClientConnected-<id>#", field 1 after splitting on "-" with
                ' the trailing "#" trimmed is the id that ListLocalUsers must show.
                Dim id As String = d.Expect("LocalClientConnected-").Split("-"c)(1).TrimEnd("#"c)
                Assert.Equal("abcd1234<Caseview>", v.Text("<Caseview>"))
                Using wrong As New Viewer(address, "pass_guess")
                    Assert.EndsWith(" - Invalid password sent.", wrong.Text("sent."))
                End Using
                ' A policy request is answered with socketpolicy.xml from the copied build folder,
                ' byte for byte.
                Using flash As New Viewer(address, "<policy-file-request/>")
                    Assert.Equal(File.ReadAllText(Path.Combine(d.Folder, "socketpolicy.xml")), flash.Text("</cross-domain-policy>"))
                End Using
                ' The refused and the policy viewers are dropped within a moment; ask after the monitor
                ' has counted again, since listing while it removes them races on the client list.
                d.Expect("SetStatistic-Local User Connections,1#")
                Threading.Thread.Sleep(300)
                Dim users As String = d.Ask("ListLocalUsers")
                Dim until As DateTime = DateTime.Now.AddSeconds(5)
                ' Polling continues until exactly one client is listed, for at most 5 seconds,
                ' because the dropped viewers may still be on the list.
                While Regex.Matches(users, "<Client>").Count <> 1 AndAlso DateTime.Now < until
                    Threading.Thread.Sleep(200)
                    users = d.Ask("ListLocalUsers")
                End While
                Assert.Equal(1, Regex.Matches(users, "<Client>").Count)
                Assert.Contains("<ClientId>" & id & "</ClientId><ip>" & address & "</ip>", users)
            End Using
            ' The reply to StopLocal is "LocalClosed#", which doesn't start with the command, so
            ' Send and Expect are used instead of Ask.
            d.Send("StopLocal")
            d.Expect("LocalClosed#")
            Dim summary As String = File.ReadAllText(Directory.GetFiles(d.Folder, "LocalServ-*.log").Single())
            ' Only the viewer that gave the right password was counted, so the recorded peak stays
            ' 1 even though three connections were open together.
            Assert.Contains("<MaxSimultaneousConnections>1</MaxSimultaneousConnections>", summary)
        End Using
    End Sub

    <Fact>
    Public Sub KeyboardDataIsLoggedAndCountedButUnlicensedViewersGetNoText()
        ' The folder is kept outside the Using so the stream log can be read after Dispose has
        ' made daldavo quit.
        Dim folder As String
        Using d As New DaldavoProcess()
            folder = d.Folder
            Assert.Equal("StartLocal-Success#", d.Ask("StartLocal-secret,EXP1"))
            Using v As New Viewer(d.LocalAddress(), "pass_secret")
                v.Text("<Caseview>")
                Assert.Equal("SendKeyboardData-Succcess#", d.Ask("SendKeyboardData-hello world"))
                ' "hello world" has 11 characters; with the CR LF that ends the logged line, that
                ' makes 13 bytes.
                d.Expect("SetStatistic-Bytes In,13#")
                Assert.Equal("SendKeyboardData-Failed. No data to send#", d.Ask("SendKeyboardData"))
                ' After 2 seconds of waiting, the viewer still holds only its greeting answer.
                Assert.Equal("abcd1234<Caseview>", v.Text(seconds:=2))
            End Using
        End Using
        Assert.Equal("hello world" & vbCrLf, File.ReadAllText(Directory.GetFiles(folder, "stream.*.log").Single()))
    End Sub

    <Fact>
    Public Sub ClearStenoResetsTheCountAndTheAddressCanBeChosen()
        Using d As New DaldavoProcess()
            Dim address As String = d.LocalAddress()
            d.Ask("SendKeyboardData-abc")
            ' "abc" counts as 3 + 2 = 5 bytes.
            d.Expect("SetStatistic-Bytes In,5#")
            Assert.Equal("ClearSteno-Success#", d.Ask("ClearSteno"))
            d.Expect("SetStatistic-Bytes In,0#")
            d.Send("RefreshIP")
            ' "GetIP-" is 6 characters, so only the text up to the end of the address is compared,
            ' and the list after it may differ.
            Assert.Equal("GetIP-" & address, d.Expect("GetIP-").Substring(0, 6 + address.Length))
            ' An address not reported by GetIP is refused, and the reported one is accepted.
            Assert.Equal("SetIP-false#", d.Ask("SetIP-203.0.113.77"))
            Assert.Equal("SetIP-true#", d.Ask("SetIP-" & address))
        End Using
    End Sub

    <Fact>
    Public Sub TheLicenceStaysUnlicensedWithAKeyThatDoesNotVerify()
        Using d As New DaldavoProcess()
            Assert.Matches("^GetLicense-.+,unlicensed#$", d.Ask("GetLicense"))
            Assert.Equal("SetLicense-Failed#", d.Ask("SetLicense-2027-0101-1234-5678"))
            ' The licence state is read again after Checkpoint, and the failed key still leaves it
            ' unlicensed.
            Assert.Equal("Checkpoint-Success#", d.Ask("Checkpoint"))
            Assert.Matches("^GetLicense-.+,unlicensed#$", d.Ask("GetLicense"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckUpdRunsTheUpdaterBetweenTheConfirmations()
        Using d As New DaldavoProcess()
            ' SetConfirm-true arrives at start-up, so it is consumed before CheckUpd. The
            ' false/true pair that follows then belongs to the update check.
            d.Expect("SetConfirm-true#")
            d.Send("CheckUpd")
            d.Expect("SetConfirm-false#")
            d.Expect("SetConfirm-true#")
            ' The updater's command line shows up on standard error. The lock matches the one the
            ' error handler holds while appending.
            SyncLock d.Errors
                Assert.Contains("rtcupdate.exe /checknow", d.Errors.ToString())
            End SyncLock
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownCommandIsRefusedAndQuitEnds()
        Using d As New DaldavoProcess()
            ' The error names the command, which is the text before the dash.
            Assert.Equal("Error-Nope not recognized.#", d.Ask("Nope-1", "Error-"))
            d.Send("Quit")
            ' The process ends within 10 seconds, so Dispose finds it exited and sends nothing
            ' more.
            Assert.True(d.WaitForExit(10))
        End Using
    End Sub

End Class
