''' <summary>
''' daldavo's Wi-Fi choice and router update, daldavo run inside a network namespace of the test's
''' own, with the route stand-in's state and the router stand-in.
''' </summary>
Public Class WifiRouterTests

    Private ReadOnly routeState As String = Path.GetTempFileName()

    Private Function Routes() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"WIN32NET_STATE", routeState}}
    End Function

    Private Sub AssertMetrics(ethernet As Integer, wireless As Integer)
        Dim state As String = File.ReadAllText(routeState)
        ' Each route line holds destination, mask, gateway, adapter number and metric, and the
        ' adapter number matches an adapter line.
        Assert.Contains("route 0.0.0.0 0.0.0.0 192.168.1.1 2 " & ethernet & vbLf, state)
        Assert.Contains("route 0.0.0.0 0.0.0.0 10.0.0.1 3 " & wireless & vbLf, state)
    End Sub

    Public Sub New()
        ' Both default routes start at metric 20, so any change the asserts find comes from
        ' daldavo.
        File.WriteAllText(routeState, "route 0.0.0.0 0.0.0.0 192.168.1.1 2 20" & vbLf & "route 0.0.0.0 0.0.0.0 10.0.0.1 3 20" & vbLf &
                          "adapter 2 6 eth0 Wired Ethernet" & vbLf & "adapter 3 71 wlan0 Wireless LAN" & vbLf)
    End Sub

    <Fact>
    Public Sub WifiIsPresentOnlyWithBothAdapters()
        Using ns As New NetNamespace()
            ' With only the wired link in the namespace, daldavo reports that there is no Wi-Fi.
            ns.AddLink("ddeth0")
            Using d As New DaldavoProcess(Routes(), netns:=ns.Name)
                Assert.Equal("WifiPresent-false#", d.Ask("WifiPresent"))
                ' Once the second link is added, the same running process reports Wi-Fi on the
                ' next request.
                ns.AddLink("wireless0")
                Assert.Equal("WifiPresent-true#", d.Ask("WifiPresent"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UseWifiMovesTheRouteMetricsAndWifiStatusFollows()
        Using ns As New NetNamespace()
            ns.AddLink("ddeth0")
            ns.AddLink("wireless0")
            Using d As New DaldavoProcess(Routes(), netns:=ns.Name)
                Assert.Equal("WifiStatus-true#", d.Ask("WifiStatus"))
                ' At startup Wi-Fi is chosen: the wireless route gets the lower metric, 50, and
                ' Ethernet gets 75.
                AssertMetrics(75, 50)
                ' The reply is the same for either request, so the metrics show which adapter was
                ' chosen.
                Assert.Equal("UseWifi-true#", d.Ask("UseWifi-false"))
                AssertMetrics(50, 75)
                Assert.Equal("WifiStatus-false#", d.Ask("WifiStatus"))
                Assert.Equal("UseWifi-true#", d.Ask("UseWifi-true"))
                AssertMetrics(75, 50)
                Assert.Equal("WifiStatus-true#", d.Ask("WifiStatus"))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs CheckSwf in a namespace where daldavo has the address given and the router setting
    ''' points at the router stand-in (serving routerFiles, when given) on the namespace's loopback.
    ''' </summary>
    Private Sub WithRouter(address As String, routerFiles As String, localSwf As Byte(), check As Action(Of DaldavoProcess))
        Using ns As New NetNamespace()
            ' The link and the host name both get the test address, which GetIP must then report.
            ns.AddLink("ddeth0", address)
            ns.NameThisHost(address)
            Dim router As Process = Nothing
            If routerFiles IsNot Nothing Then
                router = StartStandIn(Path.Combine("router", "router.py"), "--port 8080 --root " & routerFiles, ns.Name)
            End If
            Try
                Using d As New DaldavoProcess(netns:=ns.Name, prepare:=Sub(folder)
                                                                           Dim config As String = Path.Combine(folder, "daldavo.exe.config")
                                                                           File.WriteAllText(config, File.ReadAllText(config).Replace("<value>10.10.10.1</value>", "<value>127.0.0.1:8080</value>"))
                                                                           If localSwf IsNot Nothing Then File.WriteAllBytes(Path.Combine(folder, "localNetClient.swf"), localSwf)
                                                                       End Sub)
                    ' The first message daldavo sends is GetIP, and it must carry the namespace
                    ' address.
                    Assert.StartsWith("GetIP-" & address & "-", d.Expect("GetIP-"))
                    check(d)
                End Using
            Finally
                If router IsNot Nothing Then router.Kill()
            End Try
        End Using
    End Sub

    Private Shared Function RouterFiles(swfLength As Integer) As String
        Dim root As String = Path.Combine(Path.GetTempPath(), "router-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "user"))
        ' New Byte(swfLength - 1) gives swfLength zero bytes; for example, 1000 gives indices 0 to
        ' 999.
        File.WriteAllBytes(Path.Combine(root, "user", "localNetClient.swf"), New Byte(swfLength - 1) {})
        File.WriteAllText(Path.Combine(root, "user", "rtlicense.txt"), " admin:router-secret " & vbLf)
        Return root
    End Function

    <Fact>
    Public Sub CheckSwfOutsideTheRoutersSubnetFindsNoRouter()
        WithRouter("198.51.100.2", Nothing, Nothing,
                   Sub(d) Assert.Equal("CheckSwf-Router not detected. Unable to update.#", d.Ask("CheckSwf")))
    End Sub

    <Fact>
    Public Sub CheckSwfLeavesTheLatestVersionAlone()
        ' A router file of exactly this length is reported as the latest version.
        WithRouter("10.10.10.2", RouterFiles(992026), Nothing,
                   Sub(d) Assert.Equal("CheckSwf-Latest router version detected. No update necessary.#", d.Ask("CheckSwf")))
    End Sub

    <Fact>
    Public Sub CheckSwfUpdatesAnOldVersionAndSaysWhenItCannot()
        ' A 1000-byte router file is reported as an old version.
        Dim files As String = RouterFiles(1000)
        Dim newSwf As Byte() = Text.Encoding.ASCII.GetBytes("the new viewer")
        WithRouter("10.10.10.2", files, newSwf,
                   Sub(d)
                       Assert.Equal("CheckSwf-Deprecated router version detected. Updating.#", d.Ask("CheckSwf"))
                       Assert.Equal("CheckSwf-Router updated.#", d.Expect("CheckSwf-"))
                       ' The router's file now holds the local viewer's bytes.
                       Assert.Equal(newSwf, File.ReadAllBytes(Path.Combine(files, "user", "localNetClient.swf")))
                       File.Delete(Path.Combine(d.Folder, "localNetClient.swf"))
                       ' "the new viewer" is only 14 bytes, so the router is still old; with the
                       ' local copy deleted, the update cannot proceed.
                       Assert.Equal("CheckSwf-Deprecated router version detected. Updating.#", d.Ask("CheckSwf"))
                       Assert.StartsWith("CheckSwf-Router update failed.", d.Expect("CheckSwf-"))
                   End Sub)
    End Sub

    <Fact>
    Public Sub CheckSwfWithTheRouterUnreachableFindsNoFile()
        WithRouter("10.10.10.2", Nothing, Nothing,
                   Sub(d) Assert.Equal("CheckSwf-File not detected. Unable to update.#", d.Ask("CheckSwf")))
    End Sub

End Class
