''' <summary>
''' daldavo capturing the steno machine's serial port: a pseudo-terminal pair stands in for the
''' port, with the modem-line preload library, and serialinst's bundle in the splitter state.
''' </summary>
Public Class SerialTests

    <Fact>
    Public Sub ThePortListsComeFromTheBundle()
        ' The bundle daldavo reads is in splitter.txt inside d.Folder, and its input and output
        ' ports are reported one per list.
        Using d As New DaldavoProcess(serial:=True)
            Assert.Equal("GetInputPorts-COM22#", d.Ask("GetInputPorts"))
            Assert.Equal("GetOutputPorts-COM23#", d.Ask("GetOutputPorts"))
            ' The file is replaced with a state that holds only a bundle called Other, so the next
            ' GetInputPorts finds no configuration.
            File.WriteAllText(Path.Combine(d.Folder, "splitter.txt"), "bundle Other" & vbLf)
            Assert.Equal("GetInputPorts-Error. Unable to find COM port configuration.#", d.Ask("GetInputPorts"))
        End Using
    End Sub

    <Fact>
    Public Sub StartPortOpensTheListedOrTheNamedPort()
        Using d As New DaldavoProcess(serial:=True)
            ' COM99 is neither listed nor present, so the open fails and the reply names the port.
            Assert.Equal("StartPort-Failed to open COM99. Please make sure the port exists and is accessible.#", d.Ask("StartPort-COM99"))
            ' The port list is requested before StartPort-virtual, which then binds to the listed
            ' input port COM22.
            d.Ask("GetInputPorts")
            Assert.Equal("StartPort-Success. Bound to COM22#", d.Ask("StartPort-virtual"))
            ' StopPort's reply starts with PortClosed rather than StopPort-, so that prefix is
            ' passed in.
            Assert.Equal("PortClosed#", d.Ask("StopPort", "PortClosed"))
            Assert.Equal("StartPort-Success. Bound to COM22#", d.Ask("StartPort-COM22"))
        End Using
    End Sub

    <Fact>
    Public Sub BytesFromTheMachineAreLoggedAndCountedUntilStopPort()
        Dim folder As String
        Using d As New DaldavoProcess(serial:=True)
            folder = d.Folder
            Assert.Equal("StartPort-Success. Bound to COM22#", d.Ask("StartPort-COM22"))
            d.WriteToMachine("Q. Where were you?" & vbLf)
            ' "Q. Where were you?" plus the line feed is 19 bytes, so the statistic reads 19.
            d.Expect("SetStatistic-Bytes In,19#")
            Assert.Equal("PortClosed#", d.Ask("StopPort", "PortClosed"))
        End Using
        ' This is read after the Using block and needs exactly one stream log holding the bytes
        ' unchanged; Single fails on zero or several.
        Assert.Equal("Q. Where were you?" & vbLf, File.ReadAllText(Directory.GetFiles(folder, "stream.*.log").Single()))
    End Sub

End Class
