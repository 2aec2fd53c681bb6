Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' daldavo's remote meeting commands against the meeting web service and meeting server
''' stand-ins, both started by the test on free ports of this machine.
''' </summary>
Public Class MeetingTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own meeting data folder and
    ''' its own servers.
    ''' </summary>
    Private ReadOnly dataDir As String = Path.Combine(Path.GetTempPath(), "meetings-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly servers As New List(Of Process)
    ''' <summary>
    ''' Port 0 makes the system pick an unused port. Two separate listeners give the media server
    ''' and the service different ports.
    ''' </summary>
    Private ReadOnly mediaPort As Integer = FreePort()
    Private ReadOnly servicePort As Integer = FreePort()
    Private ReadOnly d As DaldavoProcess

    Public Sub New()
        Directory.CreateDirectory(dataDir)
        ' The servers start before daldavo so the service and the meeting server are listening
        ' when it first reaches them. The service is told the media address it should hand out.
        servers.Add(StartStandIn(Path.Combine("meetingserver", "meeting_server.py"), "--port " & mediaPort & " --data " & dataDir))
        servers.Add(StartStandIn(Path.Combine("meetingservice", "meeting_service.py"), "--port " & servicePort & " --meetings " &
                                 Path.Combine(RepoRoot, "stubs", "meetingservice", "meetings.txt") & " --media 127.0.0.1:" & mediaPort))
        ' serial gives daldavo the COM22 pseudo-terminal used by the serial relay test. prepare
        ' runs on the copied folder before daldavo starts, so the rewritten service address is the
        ' one it reads.
        d = New DaldavoProcess(serial:=True, prepare:=Sub(folder)
                                            Dim config As String = Path.Combine(folder, "daldavo.exe.config")
                                            File.WriteAllText(config, File.ReadAllText(config).Replace(
                                                "https://service.example/depoServiceAPI/APIServiceDepo.php", "http://127.0.0.1:" & servicePort & "/APIServiceDepo"))
                                        End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' daldavo is stopped first, while the servers it talks to are still up.
        d.Dispose()
        For Each p As Process In servers
            If Not p.HasExited Then p.Kill()
        Next
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Private Function Transcript() As String
        ' 1001 is the meeting that JoinAsGuest's connect path names. A file that doesn't exist
        ' reads as "", so WaitForTranscript("") also holds before anything is written.
        Dim f As String = Path.Combine(dataDir, "1001.transcript")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    Private Sub WaitForTranscript(expected As String)
        Dim until As DateTime = DateTime.Now.AddSeconds(10)
        While Transcript() <> expected AndAlso DateTime.Now < until
            Threading.Thread.Sleep(100)
        End While
        ' The assert runs after the 10-second poll, so a timeout reports the last transcript seen.
        Assert.Equal(expected, Transcript())
    End Sub

    Private Sub Connect()
        d.Send("StartRemote-bob,HOSTKEY1")
        ' RemoteOpened comes before the success reply, so it is awaited first; awaiting success
        ' first would skip it into Seen.
        d.Expect("RemoteOpened#")
        d.Expect("StartRemote-Success#")
    End Sub

    ''' <summary>A guest joining the meeting: a connect line of its own.</summary>
    Private Function JoinAsGuest(name As String, key As String) As TcpClient
        Dim guest As New TcpClient("127.0.0.1", mediaPort)
        ' The connect line names meeting 1001, the viewer type, the user name and the key. The key
        ' is what daldavo reports as the client id.
        Dim line As String = "{""connect"": ""rtmp://127.0.0.1:" & mediaPort & "/livedepo/1001"", ""args"": [{""ClientType"": ""viewer"", ""UserName"": """ &
                             name & """, ""dsKey"": """ & key & """}]}" & vbLf
        Dim data As Byte() = Encoding.UTF8.GetBytes(line)
        guest.GetStream().Write(data, 0, data.Length)
        Return guest
    End Function

    <Fact>
    Public Sub StartRemoteJoinsTheMeetingOnlyWithAKnownKey()
        Assert.Equal("StartRemote-Failed. Invalid credentials#", d.Ask("StartRemote-bob,NOSUCHKEY"))
        ' The same refusal comes back twice, so a failed attempt leaves daldavo ready for the next
        ' one.
        Assert.Equal("StartRemote-Failed. Invalid credentials#", d.Ask("StartRemote-bob,NOSUCHKEY"))
        Assert.StartsWith("StartRemote-Failed.", d.Ask("StartRemote-bob"))
        Connect()
    End Sub

    <Fact>
    Public Sub TranscriptReachesTheMeetingServerIncludingWhatCameBeforeTheConnection()
        ' Text sent before the connection is kept and delivered once connected. Each keyboard line
        ' reaches the transcript ending in CR LF.
        d.Ask("SendKeyboardData-before")
        Connect()
        d.Ask("SendKeyboardData-after")
        WaitForTranscript("before" & vbCrLf & "after" & vbCrLf)
    End Sub

    <Fact>
    Public Sub BytesFromTheSerialPortAreRelayedToTheMeeting()
        Connect()
        d.Ask("StartPort-COM22")
        d.WriteToMachine("steno")
        ' Bytes from the port arrive as they are written, with no line ending added.
        WaitForTranscript("steno")
    End Sub

    <Fact>
    Public Sub GuestsAreReportedListedAndRemembered()
        Assert.Equal("ListRemoteUsers-0#", d.Ask("ListRemoteUsers"))
        ' An unknown key yields an empty Client element.
        Assert.Equal("RemoteClientDetails-<?xml version=""1.0""?><Client></Client>#", d.Ask("RemoteClientDetails-annkey"))
        Connect()
        ' The & and angle brackets in the name check that both reports escape the name as XML.
        Using guest As TcpClient = JoinAsGuest("Ann & <Co>", "annkey")
            d.Expect("SetStatistic-Remote User Connections,1#")
            Assert.Equal("RemoteClientConnected-annkey#", d.Expect("RemoteClientConnected-"))
            Dim list As String = d.Ask("ListRemoteUsers")
            Assert.Contains("<Clients>", list)
            Assert.Contains("<Client><ClientId>annkey</ClientId><UserName>Ann &amp; &lt;Co&gt;</UserName>", list)
            Assert.StartsWith("RemoteClientDetails-<?xml version=""1.0""?><Client><ClientId>annkey</ClientId><UserName>Ann &amp; &lt;Co&gt;</UserName>",
                              d.Ask("RemoteClientDetails-annkey"))
        End Using
        ' Closing the guest's connection at the end of the Using drops the count back to 0.
        d.Expect("SetStatistic-Remote User Connections,0#")
        Assert.Equal("RemoteClientDisconnected-annkey#", d.Expect("RemoteClientDisconnected-"))
        Dim recent As String = d.Ask("RecentRemoteUsers")
        Assert.Contains("<ClientId>annkey</ClientId>", recent)
        Assert.Contains("<StopTime>", recent)
    End Sub

    <Fact>
    Public Sub ClearStenoClearsTheMeetingsTranscriptAndStopRemoteCloses()
        Connect()
        d.Ask("SendKeyboardData-words")
        WaitForTranscript("words" & vbCrLf)
        Assert.Equal("ClearSteno-Success#", d.Ask("ClearSteno"))
        ' Both an emptied file and a removed file read as "".
        WaitForTranscript("")
        Assert.Equal("StopRemote-Closing#", d.Ask("StopRemote"))
        d.Expect("RemoteClosed#")
    End Sub

    <Fact>
    Public Sub StopRemoteEndsTheReconnectAfterTheServerWentAway()
        Connect()
        ' servers(0) is the meeting server, added first. Killing it starts daldavo's reconnect
        ' attempts, which StopRemote must end.
        servers(0).Kill()
        d.Expect("RemoteLog-Disconnected. Attempting to reconnect#")
        d.Send("StopRemote")
        d.Expect("RemoteClosed#")
    End Sub

End Class
