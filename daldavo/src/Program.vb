' Runs a console controller: Main kills other daldavo processes, creates a synchronized output
' queue and starts the sendOut thread, then initParts builds config, licensing, the remote server,
' the COM port manager, the local server on port 8181, the network selector and the stream log.
' Each stdin line is trimmed, split at its first hyphen into a command and an argument, and
' dispatched by the command's index in cmdList; replies end with "#" and go to outq. Steno bytes
' from the port manager, and keyboard text, pass through bufferedWrite to the log, the local
' server when licensed, and the remote server. Check-in, router check and update watching run on
' their own threads and report through outq. "Quit" or a read error ends the loop and shuts the
' parts down.
Imports System.Threading
Imports System.Net
Imports System.IO
Imports System.Text

Module Program

    ''' <summary>
    ''' matchSwf compares this byte count with the router file's reported content length; any other
    ''' length counts as a different router copy.
    ''' </summary>
    Private Const LocalSwf As Long = 992026
    ''' <summary>
    ''' With 4, six existing logs shrink to three before the new one is created, so at most four
    ''' remain.
    ''' </summary>
    Private Const KeepLogs As Integer = 4
    ''' <summary>
    ''' sendOut loops while this is True; Main clears it on Quit or a read error, so the sender
    ''' stops after its current 100 ms sleep.
    ''' </summary>
    Private running As Boolean
    ''' <summary>
    ''' Many threads add to this queue, but only sendOut removes entries, always from the front,
    ''' which keeps replies in arrival order.
    ''' </summary>
    Private outq As ArrayList
    ''' <summary>
    ''' Gates local distribution in bufferedWrite; set by checkLicense at startup and by
    ''' replaceLicense afterwards.
    ''' </summary>
    Private licenseStatus As Boolean
    ''' <summary>
    ''' A positive value from verifyKey means licensed; replaceLicense declares its own local with
    ''' this name, so only checkLicense writes this field.
    ''' </summary>
    Private tmRemain As Integer
    Private localSrv As LocalServer
    Private licensor As LicensingHelper
    Private depoServer As RemoteFMS
    Private serConn As ComPortMgr
    Private configMgr As ConfigMaster
    Private cnxnMgr As NetSelector
    Private stenoProtocol, stenoPort As String
    ''' <summary>
    ''' Holds the last content length matchSwf read, set even when the status is not OK.
    ''' </summary>
    Private rtrSwf As Long
    Private updateModule As String
    Private inputLog As FileStream

    Private Sub initParts()

        rtrSwf = 0
        updateModule = My.Application.Info.DirectoryPath & "\rtcupdate.exe"

        configMgr = ConfigMaster.GetConfig
        licensor = New LicensingHelper(1)
        ' checkLicense reads configMgr and licensor, so both must exist before this call; it may
        ' also start the check-in thread.
        licenseStatus = checkLicense()

        depoServer = New RemoteFMS
        AddHandler depoServer.actionStatus, AddressOf classEventHandler
        AddHandler depoServer.remoteConnStatus, AddressOf genericLog

        serConn = New ComPortMgr
        serConn.ready = ConnectToLocalService()
        AddHandler serConn.portMethodResult, AddressOf classEventHandler
        AddHandler serConn.portStatusEvent, AddressOf genericLog
        ' All incoming port bytes arrive through bufferedWrite, which counts, logs and forwards
        ' them.
        AddHandler serConn.portDataEvent, AddressOf bufferedWrite
        ' A preference of zero or less leaves the port manager's own prefPort untouched.
        If configMgr.vportPref > 0 Then
            serConn.prefPort = configMgr.vportPref
        End If

        ' localSrv must exist before buildIPList below and before any command that handleIn routes
        ' to it.
        initLocalServ()

        cnxnMgr = New NetSelector

        stenoProtocol = configMgr.protocol
        depoServer.stenoProtocol = stenoProtocol

        ' The sender thread is already running, so the version and license line prints as soon as
        ' it is queued.
        reportSelf()
        localSrv.buildIPList()

        initStreamLog()

        ' Starting with "/silent" also starts checkUpdateProcess, which queues SetConfirm-true
        ' once no updater process remains.
        If File.Exists(updateModule) Then
            doUpdateCheck("/silent")
        End If

    End Sub

    ''' <summary>
    ''' resetLocal calls this again to replace localSrv with a fresh instance on the same port.
    ''' </summary>
    Private Sub initLocalServ()

        localSrv = New LocalServer(8181)
        AddHandler localSrv.localServStatus, AddressOf classEventHandler
        AddHandler localSrv.localServConnected, AddressOf onConnectStatus

    End Sub

    Private Sub initStreamLog()

        Dim ctm As DateTime = DateTime.Now
        Dim logDir As DirectoryInfo = New DirectoryInfo(Directory.GetCurrentDirectory())
        ' Only names matching stream.*.log in the working directory count, and that is where the
        ' new log is written.
        Dim rLogs As FileInfo() = logDir.GetFiles("stream.*.log")
        If rLogs.Length >= KeepLogs Then
            ' Sorting by ascending last write time puts the oldest log at index 0, the one deleted
            ' first.
            Array.Sort(rLogs, AddressOf compareFileDate)
            Dim flist As List(Of FileInfo) = New List(Of FileInfo)
            Dim cleanBins As Boolean = True
            flist.AddRange(rLogs)
            ' A failed delete clears cleanBins, so a locked file ends the cleanup instead of
            ' looping on the same item forever.
            While flist.Count >= KeepLogs And cleanBins
                Dim delFile As FileInfo = flist.Item(0)
                Try
                    delFile.Delete()
                    flist.RemoveAt(0)
                Catch ex As Exception
                    cleanBins = False
                End Try
            End While
        End If

        ' A relative path puts the log in the working directory, where the cleanup above looks.
        ' The ten-digit stamp has no year.
        Dim streamPath As String = "stream." & ctm.ToString("MMddHHmmss") & ".log"
        ' FileMode.Create truncates an existing file, so a run started on the same month, day and
        ' second as an older log overwrites it.
        inputLog = New FileStream(streamPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)

    End Sub

    ''' <summary>
    ''' Array.Sort comparison; a negative result puts f1 before f2, giving oldest first.
    ''' </summary>
    Private Function compareFileDate(ByVal f1 As FileInfo, ByVal f2 As FileInfo) As Integer

        Return f1.LastWriteTime.CompareTo(f2.LastWriteTime)

    End Function

    ''' <summary>
    ''' btsIn grows in bufferedWrite and is zeroed by ClearSteno; btsOut is refreshed in sendOut
    ''' from sentBytes.
    ''' </summary>
    Private btsIn As Long = 0, btsOut As Long = 0

    ''' <summary>
    ''' Servers not yet created add nothing, so this is safe to call during startup.
    ''' </summary>
    Private Function sentBytes() As Long

        Dim total As Long = 0
        If Not localSrv Is Nothing Then total += localSrv.bytesOut
        If Not depoServer Is Nothing Then total += depoServer.bytesOut

        Return total

    End Function

    ''' <summary>
    ''' Each 100 ms pass drains the whole queue, one message per console line. ydx cycles so bytes
    ''' out is checked on the pass where ydx is 1 and bytes in where it passes 9, each about once
    ''' per second; a statistic is queued only when it changed since its last report.
    ''' </summary>
    Public Sub sendOut()

        Dim ydx As Integer = 0, bOutLast As Long = 0, bInLast As Long = 0, statMsg As String
        While running
            Dim sendOutput As String
            While outq.Count > 0
                sendOutput = outq.Item(0)
                Console.Write(sendOutput)
                outq.RemoveAt(0)
                Console.WriteLine()
            End While
            ' Trace: ydx goes 1 to 10 over ten passes; at 10 it resets to 0 and the increment
            ' makes it 1, so the next pass checks bytes out.
            If ydx > 9 Then
                ydx = 0
                If btsIn <> bInLast Then
                    bInLast = btsIn
                    statMsg = "SetStatistic-Bytes In," & bInLast.ToString
                    ' Statistics are queued back into outq and print on the following pass, not
                    ' this one.
                    classEventHandler(statMsg)
                End If
            ElseIf ydx = 1 Then
                btsOut = sentBytes()
                If btsOut <> bOutLast Then
                    bOutLast = btsOut
                    statMsg = "SetStatistic-Bytes Out," & bOutLast.ToString
                    classEventHandler(statMsg)
                End If
            End If
            ydx += 1
            Thread.Sleep(100)
        End While

    End Sub

    Public Function setStenoProtocol(ByVal proto As String) As String

        ' Colons on both sides make the match whole-word and case-insensitive: "CaseView" becomes
        ' ":caseview:" and matches, while "view" becomes ":view:" and fails. The protocol is
        ' stored with the caller's casing.
        Dim protocols As String = ":caseview:bridge:keyboard:", info As String, protomatch As String = ":" & proto.ToLower & ":"

        If protocols.IndexOf(protomatch) > -1 Then
            stenoProtocol = proto
            info = "SetProtocol-Success"
            If Not depoServer Is Nothing Then
                depoServer.stenoProtocol = proto
            End If
        Else
            info = "SetProtocol-Failed. Unknown protocol"
        End If
        Return info

    End Function

    Public Function startLocalServer(ByVal info As String) As String

        Dim msg As String = "Error."
        ' Expects "password,exportCode"; pieces after the second are ignored.
        Dim chunks() As String = info.Split(Convert.ToChar(","))

        If chunks.Length < 2 Then
            msg = "StartLocal-" & msg & " Insufficient arguments"
            Return msg
        End If

        ' Password, export code and protocol are set before servStart so the server starts with
        ' current values.
        localSrv.password = chunks(0)
        localSrv.exportCode = chunks(1)
        localSrv.stenoProtocol = stenoProtocol

        Dim didStart As Boolean = localSrv.servStart()
        If didStart Then
            msg = "StartLocal-Success"
        Else
            msg = "StartLocal-Failed"
        End If

        Return msg

    End Function

    Public Function stopLocalServer() As String

        Dim didStop As Boolean = localSrv.servStop()

        If didStop Then
            Return "LocalClosed"
        Else
            Return "StopLocal-Error closing local server"
        End If

    End Function

    ''' <summary>
    ''' Refuses while the local server is active, returning False; otherwise a new LocalServer
    ''' replaces the old one.
    ''' </summary>
    Public Function resetLocal() As Boolean

        Dim didReset As Boolean = False
        If localSrv.active Then
            Return didReset
        End If

        didReset = True
        initLocalServ()
        Return didReset

    End Function

    Public Function stenoReset() As String

        If Not localSrv Is Nothing Then
            localSrv.clearText()
        End If

        If Not depoServer Is Nothing Then
            depoServer.clearRemoteSteno()
        End If

        Return "ClearSteno-Success"

    End Function

    Public Function manageWifi(ByVal arg As String) As String

        ' Any argument other than "true" in any case selects Ethernet. NetSelector returns False
        ' when it cannot manage adapters, so the reply is then "false".
        Dim swArg As String = arg.ToLower(), manageResult As Boolean, retmsg As String

        retmsg = "false"

        If swArg = "true" Then
            manageResult = cnxnMgr.selectWirelessNet(True)
        Else
            manageResult = cnxnMgr.selectWirelessNet(False)
        End If

        If manageResult Then
            retmsg = "true"
        End If

        Return retmsg

    End Function

    Public Function currentCom() As String

        Return serConn.activePort

    End Function

    Public Function currentProt() As String

        Return stenoProtocol

    End Function

    Public Function currentWifi() As Boolean

        Return cnxnMgr.usingWireless

    End Function

    Public Function currentRemote() As Boolean

        Return depoServer.connected

    End Function

    Public Sub rptCurrentCom()

        ' Nothing is reported unless the local server is running.
        If Not localSrv.active Then Return
        localSrv.markComUsage(serConn.activePort)

    End Sub

    Public Function checkLicense() As Boolean

        Dim remainLicense As Boolean = False, thdCheck As Thread
        Dim activeKey As String = configMgr.license
        tmRemain = 0

        ' An empty stored key returns False at once, and no check-in thread starts.
        If activeKey.Length < 1 Then
            activeKey = licensor.createKey("1970-01-01")
            Return remainLicense
        End If

        tmRemain = licensor.verifyKey(activeKey)
        ' The check-in below starts whatever verifyKey returned, so an expired key is still
        ' reported to the server.
        If tmRemain > 0 Then
            remainLicense = True
        End If

        ' The web request runs on its own thread, so startup does not wait for the network.
        thdCheck = New Thread(AddressOf doCheckIn)
        thdCheck.Start()

        Return remainLicense

    End Function

    Public Function replaceLicense(ByVal data As String) As Boolean

        Dim replaced As Boolean = False

        ' Keys need at least four hyphen-separated pieces; shorter input is refused before
        ' verifyKey is called.
        Dim chunks() As String = data.Split(Convert.ToChar("-"))
        If chunks.Length < 4 Then
            Return replaced
        End If

        Dim tmRemain As Integer = licensor.verifyKey(data)
        ' An invalid key is refused only while unlicensed. When licensed, a key with tmRemain
        ' below 1 is still stored and licenseStatus becomes False, yet the method returns True.
        If Not licenseStatus And tmRemain < 1 Then
            Return replaced
        End If

        If tmRemain < 1 Then
            licenseStatus = False
        Else
            licenseStatus = True
        End If

        replaced = True
        ' The key is committed before reportSelf, so the queued report shows the new key and
        ' expiry.
        configMgr.license = data
        configMgr.commit()

        reportSelf()

        Return replaced

    End Function

    Public Function fetchLicense() As String

        Dim retLicense As String = licensor.MbSerialNumber

        ' Keys under four characters are reported as "unlicensed", the same test reportSelf uses.
        If configMgr.license.Length < 4 Then
            retLicense &= ",unlicensed"
        Else
            retLicense &= "," & configMgr.license
        End If
        Return retLicense

    End Function

    Public Sub doCheckIn()

        Thread.Sleep(200)

        Dim apva As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        ' Posts the stored key and the assembly version as form fields.
        Dim data As String = "l=" & configMgr.license & "&v=" & apva

        Dim respData As String = urlRequest(data)
        ' A failed request returns "_FAIL_", which has no "REKEY", so failures are ignored here.
        If respData.IndexOf("REKEY") > -1 Then
            manageReKey(respData)
        End If

    End Sub

    Public Function urlRequest(ByVal postData As String) As String

        ' Any exception while posting or reading, including an HTTP error status, gives "_FAIL_"
        ' instead of throwing.
        Dim iStream As Stream, reader As StreamReader, txtout As StringBuilder = New StringBuilder, respTxt As String

        Dim queryUrl As String = "https://registration.example/swreg/chkpoint.php"
        respTxt = ""
        Try
            Dim postRequest As WebRequest = WebRequest.Create(queryUrl)
            postRequest.Method = "POST"
            Dim byte1() As Byte = System.Text.Encoding.UTF8.GetBytes(postData)
            postRequest.ContentType = "application/x-www-form-urlencoded"
            postRequest.ContentLength = byte1.Length

            iStream = postRequest.GetRequestStream()
            iStream.Write(byte1, 0, byte1.Length)
            iStream.Close()

            Dim postResponse As WebResponse = postRequest.GetResponse()
            iStream = postResponse.GetResponseStream()
            reader = New StreamReader(iStream)
            txtout.Append(reader.ReadToEnd())
            reader.Close()
            iStream.Close()
            postResponse.Close()
            respTxt = txtout.ToString
        Catch ex As Exception
            respTxt = "_FAIL_"
        End Try

        Return respTxt

    End Function

    Public Sub manageReKey(ByVal data As String)

        Dim [cDate], nDate As Integer, valueChunks() As String, origDate, sendDate, replacement, swreg, newkey As String, rekeyed As Boolean = True
        ' The replacement is the second space-separated word and must have a colon after its first
        ' character; the part after the colon is the new key.
        Dim chunks() As String = data.Split(Convert.ToChar(" "))

        replacement = chunks(1)
        If replacement.IndexOf(":") < 1 Then
            Return
        End If

        ' The old key is captured before replaceLicense overwrites the stored one, so the
        ' confirmation below can still send it.
        origDate = configMgr.license
        valueChunks = replacement.Split(Convert.ToChar(":"))
        swreg = configMgr.license.Replace("-", "")
        newkey = valueChunks(1).Replace("-", "")

        [cDate] = Convert.ToInt32(swreg.Substring(0, 6))
        nDate = Convert.ToInt32(newkey.Substring(0, 6))
        If [cDate] > nDate Then
            rekeyed = False
        End If

        licensor.clearReg("Run")

        ' The confirmation post is sent only when replaceLicense accepted the new key.
        If replaceLicense(valueChunks(1)) Then
            sendDate = "l=" & origDate & "&axn=" & replacement
            newkey = urlRequest(sendDate)
        End If

    End Sub

    Private Sub initRouterChk()

        Dim chk As Thread

        ' The router check runs on its own thread so handleIn returns at once; only a failure to
        ' start the thread is reported here.
        chk = New Thread(AddressOf checkLocalSwf)

        Try
            chk.Start()
        Catch ex As Exception
            Dim msg As String
            msg = "ErrorLog-" & ex.Message
            classEventHandler(msg)
        End Try

    End Sub

    ''' <summary>
    ''' The router is the routerHost setting, 10.10.10.1 by default. matchSwf returns 0 when
    ''' unreachable, 1 when the length matches and 3 when it differs.
    ''' </summary>
    Private Sub checkLocalSwf()

        Dim rtrPrefix, swfTrailer, swfId, credId As String
        rtrPrefix = "10.10.10."
        swfTrailer = "user/localNetClient.swf"
        swfId = "http://" & My.Settings.routerHost & "/" & swfTrailer
        credId = "http://" & My.Settings.routerHost & "/user/rtlicense.txt"

        ' IndexOf accepts the prefix anywhere in serverIP; without it the check ends with no web
        ' request.
        If localSrv.serverIP.IndexOf(rtrPrefix) < 0 Then
            classEventHandler("CheckSwf-Router not detected. Unable to update.")
            Return
        End If

        Dim fileMatch As Integer = matchSwf(swfId)
        ' For a different copy, the credential text is fetched and handed to RouterUpdate, and
        ' this thread polls every 150 ms until the update stops processing.
        If fileMatch = 3 Then
            classEventHandler("CheckSwf-Deprecated router version detected. Updating.")
            Dim adminCred As String = routerCreds(credId)
            Dim updRouter As RouterUpdate = New RouterUpdate(adminCred)
            AddHandler updRouter.updateRouterStatus, AddressOf classEventHandler
            updRouter.startUpdate()
            While updRouter.processing
                Thread.Sleep(150)
            End While
        ElseIf fileMatch = 1 Then
            classEventHandler("CheckSwf-Latest router version detected. No update necessary.")
        Else
            classEventHandler("CheckSwf-File not detected. Unable to update.")
        End If

    End Sub

    Private Function matchSwf(ByVal uri As String) As Integer

        Dim ret As Integer = 0

        ' Trace: an OK reply with length 992026 gives 1, and an OK reply with any other length
        ' gives 3, including -1 when no length header is sent. GetResponse throws on error
        ' statuses, so those end in the Catch with 0.
        Dim rtrCheck As WebRequest = WebRequest.Create(uri)
        rtrCheck.Method = "GET"
        Try
            Dim webResp As HttpWebResponse = CType(rtrCheck.GetResponse, HttpWebResponse)

            rtrSwf = webResp.ContentLength
            If webResp.StatusCode = HttpStatusCode.OK Then
                ret += 1
                If rtrSwf <> LocalSwf Then
                    ret += 2
                End If
            End If
            webResp.Close()
        Catch ex As Exception
            ret = 0
        End Try

        Return ret

    End Function

    Private Function routerCreds(ByVal uri As String) As String

        ' Any failure returns an empty string, which is passed to RouterUpdate unchanged.
        Dim lookup As WebRequest = WebRequest.Create(uri), resp As String = ""
        lookup.Method = "GET"
        Try
            Dim dlResp As WebResponse = CType(lookup.GetResponse, WebResponse)
            Dim dataStream As Stream = dlResp.GetResponseStream
            Dim csvReader As StreamReader = New StreamReader(dataStream)
            resp = csvReader.ReadToEnd.Trim
            dlResp.Close()
        Catch ex As Exception

        End Try

        Return resp

    End Function

    Public Sub doUpdateCheck(ByVal arg As String)

        If Not File.Exists(updateModule) Then Return

        ' SetConfirm-false goes out before the updater starts; checkUpdateProcess later sends
        ' true, or the Catch sends it at once if the start throws.
        outq.Add("SetConfirm-false#")

        If File.Exists(updateModule) Then
            Try
                Process.Start(updateModule, arg)
                Dim upWatcher As Thread
                upWatcher = New Thread(AddressOf checkUpdateProcess)
                upWatcher.Start()
            Catch ex As Exception
                outq.Add("SetConfirm-true#")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Blocks the caller until the updater exits, then queues SetConfirm-true even when starting it
    ''' failed.
    ''' </summary>
    Public Sub checkUpdateManual()

        If Not File.Exists(updateModule) Then Return
        outq.Add("SetConfirm-false#")

        If File.Exists(updateModule) Then
            Try
                Dim started As Process = Process.Start(updateModule, "/checknow")
                started.WaitForExit()

            Catch ex As Exception

            End Try
        End If

        outq.Add("SetConfirm-true#")

    End Sub

    ''' <summary>
    ''' The four-second sleep and WaitForExit both block whichever thread calls this.
    ''' </summary>
    Public Sub checkUpdateSilent()

        outq.Add("SetConfirm-false#")

        ' Wait for a couple of seconds to make sure everything is in place
        ' for startup, and that start-up is actually complete.
        Thread.Sleep(4000)

        If File.Exists(updateModule) Then
            Try
                Dim started As Process = Process.Start(updateModule, "/silent")
                started.WaitForExit()

            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' The first look comes after 2 s, and any process whose name contains "rtcupdate" keeps the
    ''' wait going, whoever started it.
    ''' </summary>
    Public Sub checkUpdateProcess()

        Dim keepGoing As Boolean = True, chkProcs() As Process, psx As Integer, sproc As Process
        While keepGoing
            Thread.Sleep(2000)
            chkProcs = Process.GetProcesses
            keepGoing = False
            For psx = 0 To chkProcs.Length - 1
                sproc = chkProcs(psx)
                If sproc.ProcessName.IndexOf("rtcupdate") > -1 Then
                    keepGoing = True
                End If
            Next
        End While

        outq.Add("SetConfirm-true#")

    End Sub

    Public Sub bufferedWrite(ByVal stenoBytes() As Byte)

        Dim bufsz As Integer = stenoBytes.Length
        ' An empty buffer changes nothing: no count, log write or forwarding.
        If bufsz < 1 Then Return

        btsIn += bufsz

        ' Moving this function into the incoming data buffer.
        ' This guarantees that I get a Jury record in all cases.
        '
        Try
            ' Write failures are swallowed so the log never stops forwarding to the servers.
            inputLog.Write(stenoBytes, 0, stenoBytes.Length)
        Catch ex As Exception

        End Try

        ' Without a license, bytes still reach the log and the remote server; only local
        ' distribution stops.
        If licenseStatus Then
            localSrv.distrib(stenoBytes)
        End If
        depoServer.sendRemoteSteno(stenoBytes)

    End Sub

    ''' <summary>
    ''' Leaves a single daldavo process, so only one instance holds port 8181.
    ''' </summary>
    Public Sub killOtherInstances()

        ' The process's own Id is skipped; kill failures such as an already exited process are
        ' ignored.
        Dim selfId As Integer = Process.GetCurrentProcess.Id, proc As Process

        For Each proc In Process.GetProcessesByName("daldavo")
            Try
                If proc.Id <> selfId Then
                    proc.Kill()
                End If
            Catch ex As Exception

            End Try
        Next

    End Sub

    ''' <summary>
    ''' Queues "daldavo-version,key,expires date#", or "daldavo-version,unlicensed#".
    ''' </summary>
    Public Sub reportSelf()

        Dim apva As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Dim appVersion As String = "daldavo-" & apva

        If configMgr.license.Length < 4 Then
            appVersion &= ",unlicensed"
        Else
            appVersion &= "," & configMgr.license
            appVersion &= ",expires " & licensor.showExpireDate(configMgr.license)
        End If
        appVersion &= "#"
        outq.Add(appVersion)
    End Sub

    ''' <summary>
    ''' Each name's position is its Case number in handleIn, so adding or reordering names means
    ''' renumbering the Select Case. Array.IndexOf matches names case-sensitively.
    ''' </summary>
    Private cmdList() As String = {"GetOutputPorts", "SetProtocol", "StartLocal", "StopLocal", "StartPort", "StopPort", _
      "StartRemote", "StopRemote", "SendKeyboardData", "ClearSteno", "WifiPresent", "WifiStatus", "UseWifi", _
      "SetLicense", "GetLicense", "Checkpoint", "CheckSwf", "RefreshIP", "SetIP", "CheckUpd", "ListRemoteUsers", _
      "ListLocalUsers", "RemoteClientDetails", "RecentRemoteUsers", "GetInputPorts"}

    Public Sub handleIn(ByVal data As String)

        ' Split at the first hyphen only: "StartLocal-pw,code" gives cmd "StartLocal" and arg
        ' "pw,code", while "StopLocal" gives an empty arg.
        Dim postCmd As Integer = data.IndexOf("-"), cmd, arg, retmsg As String, cmdx As Integer

        arg = ""
        retmsg = ""
        If postCmd < 0 Then
            cmd = data
        Else
            cmd = data.Substring(0, postCmd)
            arg = data.Substring(postCmd + 1)
        End If

        cmdx = Array.IndexOf(cmdList, cmd)

        If cmdx < 0 Then
            Dim errout As String = "Error-" & cmd & " not recognized.#"
            outq.Add(errout)
            Return
        End If

        Select Case cmdx
            Case 0
                retmsg = "GetOutputPorts-" & serConn.getPortList(ComPortMgr.portSide.portOutput)
            Case 1
                If arg.Length < 1 Then
                    retmsg = "Error-Invalid arguments for " & cmd & "."
                Else
                    retmsg = setStenoProtocol(arg)
                End If
            Case 2
                If arg.Length < 1 Then
                    retmsg = "Error-Invalid arguments for " & cmd & "."
                Else
                    retmsg = startLocalServer(arg)
                End If
            Case 3
                retmsg = stopLocalServer()
            Case 4
                ' StartPort, StopPort, CheckSwf, RefreshIP, CheckUpd and RecentRemoteUsers leave
                ' retmsg empty, so handleIn queues no reply of its own.
                serConn.startComPort(arg)
            Case 5
                serConn.stopComPort()
            Case 6
                ' Needs two comma-separated values; with fewer, ucArgs(1) throws, and the Catch
                ' reports the exception message as a failure. A successful start sends no reply
                ' here.
                Dim validUsr As Boolean, ucArgs() As String = arg.Split(Convert.ToChar(","))
                Try
                    validUsr = depoServer.validate(ucArgs(0), ucArgs(1))
                    If validUsr Then
                        depoServer.connectionStart()
                        If localSrv.active Then
                            localSrv.markRemoteUsage()
                        End If
                    Else
                        retmsg = "StartRemote-Failed. Invalid credentials"
                    End If
                Catch ex As Exception
                    retmsg = "StartRemote-Failed. " & ex.Message
                End Try
            Case 7
                retmsg = "StopRemote-Closing"
                depoServer.connectionStop()
            Case 8 ' send Keyboard Data
                If arg.Length < 1 Then
                    retmsg = "SendKeyboardData-Failed. No data to send"
                Else
                    Dim mesg As String = arg & vbNewLine
                    Dim bdata As Byte() = System.Text.Encoding.UTF8.GetBytes(mesg)
                    bufferedWrite(bdata)
                    retmsg = "SendKeyboardData-Succcess"
                End If
            Case 9
                ' Zeroing the counter lets sendOut report the drop on its next bytes-in check.
                btsIn = 0
                retmsg = stenoReset()
            Case 10
                ' True only when an up wireless adapter and an up Ethernet adapter both exist;
                ' detection also resets the default metrics and selects wireless.
                If cnxnMgr.reCheck() Then
                    retmsg = cmd & "-true"
                Else
                    retmsg = cmd & "-false"
                End If
            Case 11
                If cnxnMgr.usingWireless Then
                    retmsg = cmd & "-true"
                Else
                    retmsg = cmd & "-false"
                End If
            Case 12
                retmsg = cmd & "-" & manageWifi(arg)
            Case 13
                Dim replaceSuccess As Boolean = replaceLicense(arg)
                If replaceSuccess Then
                    retmsg = cmd & "-Success"
                Else
                    retmsg = cmd & "-Failed"
                End If
            Case 14
                retmsg = cmd & "-" & fetchLicense()
            Case 15
                ' The reply is queued right away, while the check-in keeps running on its own
                ' thread.
                retmsg = cmd & "-Success"
                checkLicense()

            Case 16
                initRouterChk()

            Case 17
                localSrv.buildIPList()

            Case 18
                Dim ipChoose As Boolean = localSrv.selectLocalIP(arg)
                If ipChoose Then
                    retmsg = cmd & "-true"
                Else
                    retmsg = cmd & "-false"
                End If

            Case 19
                doUpdateCheck("/checknow")

            Case 20
                ' When connected, the reply is left to the remote server; otherwise "0" is sent.
                If depoServer.connected Then
                    depoServer.allClientDetails()
                Else
                    retmsg = cmd & "-0"
                End If
            Case 21
                retmsg = cmd & "-" & localSrv.liveLocalStats()
            Case 22
                retmsg = cmd & "-" & depoServer.sglClientDetails(arg)
            Case 23
                depoServer.recentRemote()
            Case 24
                retmsg = "GetInputPorts-" & serConn.getPortList(ComPortMgr.portSide.portInput)
            Case Else
                retmsg = "Error-No implementation"

        End Select

        ' Every direct reply gets "#" appended; commands that set nothing queue nothing.
        If retmsg.Length > 0 Then
            retmsg &= "#"
            outq.Add(retmsg)
        End If

    End Sub

    ''' <summary>
    ''' Other daldavo processes are killed first. outq and the sender thread exist before initParts,
    ''' because initParts queues messages.
    ''' </summary>
    Sub Main()
        ' This runs first, so another instance cannot hold port 8181 when initParts builds the
        ' local server.
        killOtherInstances()
        Dim sendThread As Thread, userInput As String = ""

        running = True
        ' Events, the check-in and the update watcher add from their own threads.
        outq = ArrayList.Synchronized(New ArrayList)

        btsIn = 0
        btsOut = 0

        sendThread = New Thread(AddressOf sendOut)
        sendThread.Start()

        initParts()

        ' The match is exact and case-sensitive after trimming, so "quit" goes to handleIn and
        ' gets an error reply.
        While userInput <> "Quit"
            Try
                ' When stdin closes, ReadLine returns Nothing and Trim throws, which the Catch
                ' turns into an orderly shutdown.
                userInput = Console.In.ReadLine.Trim(eolChars)

                If userInput <> "Quit" Then
                    handleIn(userInput)
                Else
                    running = False
                End If
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                running = False
                Exit While
            End Try
        End While

        ' Shutdown runs in order: service disconnect, local server, remote connection if open,
        ' then the stream log.
        DisconnectFromService()

        If Not localSrv Is Nothing Then
            localSrv.servStop()
        End If

        If depoServer.connected Then
            depoServer.connectionStop()
        End If

        If inputLog.CanWrite Then
            inputLog.Close()
        End If

    End Sub

    ''' <summary>
    ''' Both ends are trimmed, so "StopLocal#" followed by CR LF becomes "StopLocal".
    ''' </summary>
    Private eolChars() As Char = {CChar(" "), CChar("#"), CChar(vbLf), CChar(vbCr), CChar(vbTab)}

    Private Sub fmsEventHandler(ByVal info As String)

        ' Queues the text unchanged, without adding "#".
        outq.Add(info)

    End Sub

    Private Sub onLocalServStatus(ByVal status As String)


    End Sub

    Private Sub onConnectStatus(ByVal cnx As Boolean)


    End Sub

    Private Sub classEventHandler(ByVal info As String)

        ' "#" is appended only when missing, so event text that already ends in "#" is not
        ' doubled.
        If Not info.EndsWith("#") Then
            info &= "#"
        End If
        outq.Add(info)

    End Sub

    Private Sub genericLog(ByVal message As String)


    End Sub

    Private simCtr As Integer = 0
    Private myCtr As Integer = 0

End Module
