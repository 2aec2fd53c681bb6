' Installs, resets or removes a serial port splitter setup together with a bundle of two COM ports
' named by myBundleName. Main picks the mode from the first argument and checks that the three
' installer executables sit beside the program. It then runs those installers through Process,
' connects to the local service, and builds or deletes the bundle. Building follows a fixed order:
' collect real ports, collect ports already used by any bundle, choose the first two free names
' from COM21 upward, describe them as input and output ports, then commit them. The module-level
' lists and flags hold the shared state that each step fills for the next.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.ServiceProcess
Module Program


    ''' <summary>
    ''' Port type handed to BundleAddPort; addPortSetting only ever chooses portReal or portVirtual.
    ''' </summary>
    Public Enum portType
        portReal = 1
        portVirtual = 2
        portShared = 4
    End Enum

    ''' <summary>
    ''' Side of a bundle port; the values 0 and 1 line up with the side counter used in
    ''' buildDefaults.
    ''' </summary>
    Public Enum portSide
        portInput = 0
        portOutput = 1
    End Enum
    Private myBundleName As String = "LiveCloud COM Ports"
    ''' <summary>
    ''' One port for commitBundle to add; isMain makes commitBundle also set it as the main port of
    ''' its side.
    ''' </summary>
    Private Structure portSettings
        Dim name As String
        Dim pSide As portSide
        Dim pType As portType
        Dim isMain As Boolean
    End Structure
    ''' <summary>
    ''' Ports queued for commitBundle, cleared and refilled by buildBundle.
    ''' </summary>
    Private myPortBdl As List(Of portSettings)
    ''' <summary>
    ''' Names of physical ports on the system, used to choose portReal over portVirtual.
    ''' </summary>
    Private realPorts As List(Of String)
    ''' <summary>
    ''' Port names already used by any bundle; nothing clears this list, so entries accumulate
    ''' across calls within one run.
    ''' </summary>
    Private rsvdPorts As List(Of String)
    ''' <summary>
    ''' Set when a bundle named myBundleName exists; only commitBundle clears it, after a successful
    ''' delete.
    ''' </summary>
    Private hasBundle As Boolean
    ''' <summary>
    ''' Port names picked by buildDefaults for the input and output sides.
    ''' </summary>
    Private bundleIn As String
    Private bundleOut As String
    ''' <summary>
    ''' Full paths of the three installer executables, set at the start of Main.
    ''' </summary>
    Private drvr As String
    Private shar As String
    Private splt As String

    '***************************************************
    'Name : addPortSetting
    'Purpose : add ports to the list that will be added to the bundle
    '        : port type depends on port's asigment (real or virtual)
    'Parameters: port name, port asigment
    '***************************************************
    Private Sub addPortSetting(ByVal portname As String, ByVal psd As portSide)
        Dim pd As portSettings
        pd = New portSettings
        pd.name = portname
        pd.pSide = psd
        ' A name found among the real ports keeps the real type; any other name, such as a
        ' COM21-upward default, is set up as virtual.
        If (realPorts.Contains(portname) = True) Then
            pd.pType = portType.portReal
        Else
            pd.pType = portType.portVirtual
        End If
        ' Every port added here is marked main; with one port per side, each becomes the main port
        ' of its side.
        pd.isMain = True
        myPortBdl.Add(pd)
    End Sub

    '***************************************************
    'Name : findRealPorts
    'Purpose : generate list of the real ports existing on the system
    'Parameters: no
    '***************************************************
    Private Sub findRealPorts()
        Dim pl As New Object
        Dim pp() As String
        realPorts.Clear()
        ' The out value starts as 0 and replaces the list only if an array comes back, so on
        ' failure realPorts stays empty.
        pl = 0
        If GetRealPortsList(pl) = True Then
            If IsArray(pl) Then
                pp = CType(pl, String())
                realPorts.AddRange(pp)
            End If
        End If
    End Sub

    '***************************************************
    'Name : findReservedPorts
    'Purpose : generate list of the ports already existing in the bundle
    '        : if bundle with same name already exists - destroy it
    'Parameters: no
    '***************************************************
    Private Sub findReservedPorts()
        Dim bdl As New Object
        Dim pNames() As String
        Dim pname As String
        Dim pIn As String
        Dim pOut As String
        Dim idx As Integer
        Dim i As Integer
        Dim lastIdx As Integer
        bdl = 0
        If GetBundlesNames(bdl) = True Then
            If IsArray(bdl) Then
                pNames = CType(bdl, String())
                ' Detects an existing bundle of our name; the flag drives the delete in
                ' commitBundle and destroyBundle.
                idx = Array.IndexOf(pNames, myBundleName)
                If (idx > -1) Then
                    hasBundle = True
                End If
                i = 0
                lastIdx = pNames.Length - 1
                ' Ports of every bundle, ours included, are reserved on both the input and output
                ' sides.
                For i = 0 To lastIdx
                    pname = pNames(i)
                    pIn = pname + "\IN"
                    pOut = pname + "\OUT"
                    BuildReservedList(pname, portSide.portInput, pIn)
                    BuildReservedList(pname, portSide.portOutput, pOut)
                Next
            End If
        Else
            ' On failure nothing is added to rsvdPorts and hasBundle keeps its earlier value.
            Console.WriteLine("GetBundlesNames() - failed")
            Exit Sub
        End If
    End Sub

    '***************************************************
    'Name : BuildReservedList
    'Purpose : generate list of ports for given bundle and side
    'Parameters: bundle name, port side, HKEY for reserved list
    '***************************************************
    Private Function BuildReservedList(ByVal sBundle As String, ByVal side As portSide, ByVal sKey As String) As Boolean
        Dim ports As New Object
        Dim Ports_Arr() As String
        Dim i As Integer
        ports = 0
        If GetPortsNamesByBundleAndSide(CObj(sBundle), side, ports) = True Then
            If IsArray(ports) Then
                Ports_Arr = CType(ports, String())
                ' Names already present are skipped, so a port used by several bundles or sides
                ' appears once.
                For i = LBound(Ports_Arr) To UBound(Ports_Arr)
                    If (rsvdPorts.IndexOf(Ports_Arr(i)) < 0) Then
                        rsvdPorts.Add(Ports_Arr(i))
                    End If
                Next i
            End If
        Else
            ' False only when the query fails; a non-array result still returns True with nothing
            ' added.
            Return False
        End If
        Return True
    End Function

    '***************************************************
    'Name : buildDefaults
    'Purpose : set default name for port in bundle
    '***************************************************
    Private Sub buildDefaults()
        Dim idx As Integer
        Dim side As Integer
        Dim pname As String
        ' Search starts at COM21 and walks upward; side moves from input (0) to output (1) only
        ' when a free name is found. Example: with COM21 and COM23 reserved, COM22 becomes the
        ' input and COM24 the output.
        idx = 21
        pname = "COM" + idx.ToString
        side = 0
        While side < 2
            If (rsvdPorts.IndexOf(pname) < 0) Then
                If side = 0 Then
                    bundleIn = pname
                Else
                    bundleOut = pname
                End If
                side = side + 1
            End If
            ' idx advances on every pass, so the output never reuses the input's name even though
            ' that name is not added to rsvdPorts.
            idx = idx + 1
            pname = "COM" + idx.ToString
        End While
    End Sub

    '***************************************************
    'Name : commitBundle
    'Purpose : add bundle to splitter
    '***************************************************
    Private Sub commitBundle()
        Dim b As Object
        b = myBundleName
        Dim p As Object
        Dim s As portSide
        Dim t As portType
        Dim ports() As portSettings
        ports = myPortBdl.ToArray()
        Dim i As Integer
        ' A bundle of the same name is deleted first so AddBundle creates it fresh; if the delete
        ' fails, hasBundle stays True and AddBundle is still tried.
        If hasBundle Then
            If DeleteBundle(CObj(myBundleName)) Then
                hasBundle = False
            End If
        End If

        If AddBundle(b) Then
            ShowError("New bundle '" + myBundleName + "' was added")
            ' Ports are added in queue order with their side and type; the first failure deletes
            ' the whole bundle and ends the loop, so no partly filled bundle is left.
            For i = LBound(ports) To UBound(ports)
                b = myBundleName
                p = ports(i).name
                s = ports(i).pSide
                t = ports(i).pType
                If (Not BundleAddPort(b, s, p, t)) Then
                    ShowError("BundleAddPort() failed")
                    DeleteBundle(b)
                    ShowError("Bundle '" + myBundleName + "' was removed")
                    Exit For
                End If
                ShowError("port '" + ports(i).name + "' was added to '" + myBundleName + "'")
                ' A failure to set the main port is only reported, and the loop carries on with
                ' the next port.
                If ports(i).isMain = True Then
                    b = myBundleName
                    p = ports(i).name
                    s = ports(i).pSide
                    If (Not BundleSetMainPortForSide(b, s, p)) Then
                        ShowError("BundleSetMainPortForSide() failed")
                    End If
                End If
            Next
        Else
            ShowError("AddBundle() failed")
        End If
    End Sub

    '***************************************************
    'Name : buildBundle
    'Purpose : generate bundle for splitter from given lists
    '***************************************************
    Private Sub buildBundle()
        ' Order matters: real ports decide types in addPortSetting, and reserved ports must be
        ' known before buildDefaults picks names.
        findRealPorts()
        findReservedPorts()
        myPortBdl.Clear()
        buildDefaults()
        addPortSetting(bundleIn, portSide.portInput)
        addPortSetting(bundleOut, portSide.portOutput)
        commitBundle()
    End Sub

    '***************************************************
    'Name : destroyBundle
    'Purpose : remove bundle from splitter
    '***************************************************
    Private Sub destroyBundle()
        Dim b As Object
        ' Refreshes hasBundle and rsvdPorts; the delete runs only if our bundle name was found.
        findReservedPorts()
        If (hasBundle = True) Then
            b = myBundleName
            If DeleteBundle(b) Then
                ShowError("Deleted bundle: " + myBundleName + ".")
            End If
        End If
    End Sub

    '***************************************************
    'Name : readyForInstall
    'Purpose : check for an existing installation in the system
    '        : before installation
    '***************************************************
    Private Function readyForInstall() As Boolean
        Dim rdy As Boolean = True
        Try
            ' A known service means an existing installation: a stopped service is started and
            ' False is returned. If querying it throws, as ServiceController does for a service
            ' that is not installed, rdy stays True.
            Dim sc As New ServiceController("splitter_share_service")
            If (sc.Status = ServiceProcess.ServiceControllerStatus.Stopped) Then
                sc.Start()
            End If
            rdy = False
            System.Console.WriteLine("Existing installation detected.")
        Catch ex As Exception
        End Try

        Return rdy
    End Function

    '***************************************************
    'Name : installDrivers
    'Purpose : install all required drivers
    '***************************************************
    Private Sub installDrivers()
        Dim proc As New System.Diagnostics.Process
        ' One Process object serves every step, and WaitForExit makes each run finish before the
        ' next starts. Arguments carries over between runs, so the first two installers start with
        ' none and later splt runs use whatever was set last.
        proc.StartInfo.CreateNoWindow = True
        proc.StartInfo.UseShellExecute = False
        Try
            proc.StartInfo.FileName = drvr
            Console.WriteLine("Installing virtual port drivers...")
            proc.Start()
            proc.WaitForExit()

            proc.StartInfo.FileName = shar
            Console.WriteLine("Installing serial sharing drivers...")
            proc.Start()
            proc.WaitForExit()

            proc.StartInfo.FileName = splt
            proc.StartInfo.Arguments = "REG ""licensee.example"" ""<LICENSE_KEY>"""
            Console.WriteLine("Registering...")
            proc.Start()
            proc.WaitForExit()

            proc.StartInfo.Arguments = "install"
            Console.WriteLine("Installing splitter...")
            proc.Start()
            proc.WaitForExit()

            proc.StartInfo.Arguments = "enable"
            Console.WriteLine("Starting splitter service...")
            proc.Start()
            proc.WaitForExit()
        Catch ex As Exception
            ' An exception skips the remaining steps; steps already run are not undone.
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    '***************************************************
    'Name : removeDrivers
    'Purpose : deinstall all previously installed drivers
    '***************************************************
    Private Sub removeDrivers()
        Dim proc As New System.Diagnostics.Process
        proc.StartInfo.CreateNoWindow = True
        proc.StartInfo.UseShellExecute = False
        Try
            ' Runs in reverse of the install order: the splitter is disabled and uninstalled
            ' before both driver installers are run with /u.
            proc.StartInfo.FileName = splt
            proc.StartInfo.Arguments = "disable"
            Console.WriteLine("Stopping splitter service...")
            proc.Start()
            proc.WaitForExit()

            proc.StartInfo.Arguments = "uninstall"
            Console.WriteLine("Uninstalling splitter...")
            proc.Start()
            proc.WaitForExit()


            proc.StartInfo.FileName = drvr
            proc.StartInfo.Arguments = "/u"
            Console.WriteLine("Uninstalling virtual port drivers...")
            proc.Start()
            proc.WaitForExit()

            proc.StartInfo.FileName = shar
            proc.StartInfo.Arguments = "/u"
            Console.WriteLine("Uninstalling serial sharing drivers...")
            proc.Start()
            proc.WaitForExit()
        Catch ex As Exception
            ShowError(ex.Message)
        End Try
    End Sub

    '***************************************************
    'Name : ShowError
    'Purpose : output string to console
    'Parameters: string to display
    '***************************************************
    Private Sub ShowError(ByVal msg As String)
        ' All status messages go to the console this way, including success notices from
        ' commitBundle.
        System.Console.WriteLine(msg)
    End Sub

    '***************************************************
    'Name : Main
    'Purpose : determinate mode of operation according to arguments
    '***************************************************
    Public Sub Main()
        Dim mode As String = "install"
        Dim arr() As String
        Dim idx As Integer = 0
        Dim execCount As Integer = 0
        arr = New String() {"install", "reset", "uninstall"}
        drvr = My.Application.Info.DirectoryPath + "\vspdxp_install.exe"
        shar = My.Application.Info.DirectoryPath + "\ss_install.exe"
        splt = My.Application.Info.DirectoryPath + "\service_sspliter.exe"
        myPortBdl = New List(Of portSettings)
        realPorts = New List(Of String)
        rsvdPorts = New List(Of String)
        ' All three installers must exist in the program folder; if any is missing, Main exits
        ' without printing anything.
        If (IO.File.Exists(drvr)) Then
            execCount += 1
        End If
        If (IO.File.Exists(shar)) Then
            execCount += 1
        End If
        If (IO.File.Exists(splt)) Then
            execCount += 1
        End If
        If (execCount < 3) Then
            Exit Sub
        End If

        ' Mode defaults to install; the first argument is lowercased, and its index in arr selects
        ' the case below.
        If (My.Application.CommandLineArgs.Count > 0) Then
            mode = My.Application.CommandLineArgs(0).ToLower()
        End If
        idx = Array.IndexOf(arr, mode)
        If idx < 0 Then
            Console.WriteLine(mode + " - not supported")
            Exit Sub
        End If

        Select Case idx
            Case 0 : 'install
                'check existing installation
                If (readyForInstall() = True) Then
                    installDrivers()
                    ' Waits three seconds after the installers finish before connecting; if
                    ' readyForInstall found an existing installation, nothing is installed or
                    ' built.
                    Thread.Sleep(3000)
                    If (ConnectToLocalService() = True) Then
                        buildBundle()
                        Console.WriteLine("Complete.")
                    Else
                        Console.WriteLine("No connection to local service. Bundle not created.")
                    End If
                End If
            Case 1 : 'reset
                ' Reset deletes our bundle and rebuilds it; because rsvdPorts still holds the old
                ' bundle's ports, the rebuilt bundle takes names past them, e.g. COM23 and COM24
                ' after COM21 and COM22.
                If (ConnectToLocalService() = True) Then
                    destroyBundle()
                    Thread.Sleep(500)
                    buildBundle()
                Else
                    Console.WriteLine("Unable to connect to the local splitter service.")
                End If
            Case 2 : 'uninstall
                If (ConnectToLocalService() = True) Then
                    destroyBundle()
                End If
                ' Drivers are removed even when the service connection fails, in which case the
                ' bundle is not deleted.
                removeDrivers()
                Console.WriteLine("Complete.")
            Case Else :
        End Select
    End Sub

End Module
