/*
 * These tests drive MMInetInternet by writing a text state file that describes routes, adapters
 * and WLAN interfaces, and pointing the WIN32NET_STATE environment variable at it before each
 * call. Setters are checked by reading the file back and finding the rewritten default-route
 * lines. Getters are checked through their out parameters. Success returns 0, and the failure
 * tests assert specific non-zero codes.
 */
using System;
using System.IO;
using MMInetInteropDll;
using Xunit;

/// <summary>
/// MMInetInternet against the native stand-in of the IP Helper and WLAN APIs, reading the result
/// back from the stand-in's state file.
/// </summary>
public class MMInetInternetTests
{
    const string WlanGuid = "{3F2504E0-4F89-11D3-9A0C-0305E82C3301}";
    /// <summary>
    /// xUnit builds a new instance for each test, so each test gets its own temporary file.
    /// </summary>
    readonly string statePath = Path.GetTempFileName();

    void WriteState(int ethernetMetric, int wirelessMetric, string wirelessAdapter = "3 71 wlan0 Wireless LAN")
    {
        File.WriteAllText(statePath,
            "route 0.0.0.0 0.0.0.0 192.168.1.1 2 " + ethernetMetric + "\n" +
            "route 192.168.1.0 255.255.255.0 0.0.0.0 2 5\n" +
            "route 10.0.0.0 255.0.0.0 0.0.0.0 3 5\n" +
            "route 0.0.0.0 0.0.0.0 10.0.0.1 3 " + wirelessMetric + "\n" +
            "adapter 2 6 eth0 Wired Ethernet\n" +
            "adapter " + wirelessAdapter + "\n" +
            "wlan " + WlanGuid + " 1 Wireless LAN\n");
        // The variable is process-wide, so it is set after the file is complete and is read back
        // by the code under test.
        Environment.SetEnvironmentVariable("WIN32NET_STATE", statePath);
    }

    string Routes()
    {
        return File.ReadAllText(statePath);
    }

    [Fact]
    public void GetDefaultMetricValueReturnsBothMetrics()
    {
        WriteState(20, 30);
        int eth, wls;
        Assert.Equal(0, new MMInetInternet().GetDefaultMetricValue(out eth, out wls));
        Assert.Equal(20, eth);
        Assert.Equal(30, wls);
    }

    [Fact]
    public void AnEthernetTypedAdapterNamedAfterTheWlanInterfaceCountsAsWireless()
    {
        // Interface 3 keeps Ethernet type 6, but its name matches the WLAN interface GUID, and its
        // metric is still reported as wireless.
        WriteState(20, 30, "3 6 " + WlanGuid + " Wireless LAN");
        int eth, wls;
        Assert.Equal(0, new MMInetInternet().GetDefaultMetricValue(out eth, out wls));
        Assert.Equal(30, wls);
    }

    [Fact]
    public void SetDefaultMetricValueWritesBoth()
    {
        WriteState(20, 20);
        Assert.Equal(0, new MMInetInternet().SetDefaultMetricValue(7, 16));
        Assert.Contains("route 0.0.0.0 0.0.0.0 192.168.1.1 2 7\n", Routes());
        Assert.Contains("route 0.0.0.0 0.0.0.0 10.0.0.1 3 16\n", Routes());
    }

    [Fact]
    public void SetWireLessInternetPutsWirelessFirst()
    {
        WriteState(20, 20);
        Assert.Equal(0, new MMInetInternet().SetWireLessInternet());
        // Lower metric wins, so wireless gets 50 and Ethernet 75.
        Assert.Contains("route 0.0.0.0 0.0.0.0 192.168.1.1 2 75\n", Routes());
        Assert.Contains("route 0.0.0.0 0.0.0.0 10.0.0.1 3 50\n", Routes());
    }

    [Fact]
    public void SetEthernetInternetPutsEthernetFirst()
    {
        WriteState(20, 20);
        Assert.Equal(0, new MMInetInternet().SetEthernetInternet());
        Assert.Contains("route 0.0.0.0 0.0.0.0 192.168.1.1 2 50\n", Routes());
        Assert.Contains("route 0.0.0.0 0.0.0.0 10.0.0.1 3 75\n", Routes());
    }

    [Fact]
    public void ASingleRouteGivesGeneralFailureAndChangesNothing()
    {
        // Only one default route exists, so there is no pair to reorder.
        File.WriteAllText(statePath, "route 0.0.0.0 0.0.0.0 192.168.1.1 2 20\nadapter 2 6 eth0 Wired Ethernet\n");
        Environment.SetEnvironmentVariable("WIN32NET_STATE", statePath);
        var net = new MMInetInternet();
        // 31 is the Win32 general-failure code, and neither setter may touch the file.
        Assert.Equal(31, net.SetWireLessInternet());
        Assert.Equal(31, net.SetEthernetInternet());
        Assert.Equal("route 0.0.0.0 0.0.0.0 192.168.1.1 2 20\nadapter 2 6 eth0 Wired Ethernet\n", Routes());
    }

    [Fact]
    public void SetEthernetInternetReportsAFailedTableOrAdapterRead()
    {
        // A missing state file gives 2, the Win32 file-not-found code.
        Environment.SetEnvironmentVariable("WIN32NET_STATE", statePath + ".missing");
        Assert.Equal(2, new MMInetInternet().SetEthernetInternet());
        // Both default routes are present but no adapter lines exist, so the adapter read fails.
        File.WriteAllText(statePath, "route 0.0.0.0 0.0.0.0 192.168.1.1 2 20\nroute 0.0.0.0 0.0.0.0 10.0.0.1 3 20\n");
        Environment.SetEnvironmentVariable("WIN32NET_STATE", statePath);
        Assert.Equal(232, new MMInetInternet().SetEthernetInternet());
    }
}
