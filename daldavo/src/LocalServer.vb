' Runs a TCP server that accepts viewer connections on one local IPv4 address and port, sends them
' transcript bytes converted from Latin-1 to UTF-8, and keeps a history buffer for viewers that
' lack the latest text. servStart opens the listener and starts two threads: an accept loop and a
' monitor that drops disconnected viewers every 100 ms and sends history every 15th pass. Both
' threads, distrib and clearText share the viewer list, and each iterates over a copy taken under
' its lock. Each started session fills a LocalUsage record, which servStop posts once as XML;
' failed posts are saved to LocalServ-*.log files and retried by a thread started in the
' constructor.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.IO
Imports System.Xml

Public Class LocalServer
    Private running As Boolean = False
    ''' <summary>
    ''' Default port, replaced in New only by a value above 1024.
    ''' </summary>
    Private portNo As Integer = 8888
    Private serverSocket As TcpListener
    Private clientSocket As TcpClient
    ''' <summary>
    ''' Incremented on every accept-loop pass before the blocking accept, then passed to startClient
    ''' as text, so it numbers connections in order; the open-viewer count is clientList.Count.
    ''' </summary>
    Private clientCount As Integer
    Private clientList As List(Of ClientHandle)
    ''' <summary>
    ''' Every converted byte passed to distrib since the last clearText; histLoader sends all of it
    ''' to viewers that lack the latest text.
    ''' </summary>
    Private hstBuf As List(Of Byte)
    Private ipAddressList As List(Of IPAddress)
    Private ipListAll As String
    Private myIP As String
    Private myIPAddress As IPAddress
    ''' <summary>
    ''' 1 lets getDefaultIP choose by the router prefix; 0 after selectLocalIP took an explicit
    ''' address, so getDefaultIP then prefers that address's first eight characters.
    ''' </summary>
    Private ipAuto As Integer
    ''' <summary>
    ''' Set when a viewer connects or is dropped; the monitor then raises one connection-count
    ''' status and clears it.
    ''' </summary>
    Private sendCounts As Boolean = False
    Private policyxml As String
    Private lcNetPass As String
    Private lcNetExport As String
    Private stenoType As String
    Private stenoID As String
    Private btsOut As Long
    Private btsIn As Integer
    Private usageRpt As LocalUsage
    ''' <summary>
    ''' True outside a started session, so a servStop with no session reports nothing; servStart
    ''' clears it to arm the single report.
    ''' </summary>
    Private useReported As Boolean

    Public Event localServStatus(ByVal info As String)
    Public Event localServConnected(ByVal isConnected As Boolean)
    Public Property password As String
        Get
            Return lcNetPass
        End Get
        Set(value As String)
            lcNetPass = value
        End Set
    End Property
    Public Property exportCode As String
        Get
            Return lcNetExport
        End Get
        Set(value As String)
            lcNetExport = value
        End Set
    End Property
    Public Property stenoProtocol As String
        Get
            Return stenoType
        End Get
        Set(value As String)
            stenoType = value
        End Set
    End Property
    Public ReadOnly Property active As Boolean
        Get
            Return running
        End Get
    End Property
    Public ReadOnly Property serverIP As String
        Get
            Return myIP
        End Get
    End Property
    Public ReadOnly Property connections As Integer
        Get
            Return clientList.Count
        End Get
    End Property
    Public ReadOnly Property policy As String
        Get
            Return policyxml
        End Get
    End Property
    Public ReadOnly Property stenoSessionID As String
        Get
            Return stenoID
        End Get
    End Property
    Public ReadOnly Property bytesOut As Long
        Get
            Return btsOut
        End Get
    End Property


    ''' <summary>
    ''' servStart reads myIPAddress, which only selectLocalIP and getDefaultIP assign, so one of
    ''' them must run first; buildIPList can reach getDefaultIP.
    ''' </summary>
    Public Sub New(ByVal port As Integer)
        If port > 1024 Then portNo = port
        ipAuto = 1
        ipAddressList = New List(Of IPAddress)
        clientCount = 0
        btsOut = 0

        clientList = New List(Of ClientHandle)
        hstBuf = New List(Of Byte)

        myIP = ""
        lcNetPass = ""
        lcNetExport = ""
        useReported = True

        ' Runs apart from any session, so log files left by earlier failed reports are retried
        ' even if the server is never started.
        Dim chkReportThread As Thread = New Thread(AddressOf checkOldReports)
        chkReportThread.Start()
    End Sub

    ''' <summary>
    ''' Returns running: False when the listener cannot be built, when the address is loopback, or
    ''' when Start throws; True only after both threads are started.
    ''' </summary>
    Public Function servStart() As Boolean
        myIP = myIPAddress.ToString

        Try
            serverSocket = New TcpListener(myIPAddress, portNo)
        Catch ex As Exception
            Return False
        End Try

        ' The policy file is read on the first start only; loadPolicy is outside any Try here, so
        ' its exception reaches the caller.
        If policyxml Is Nothing Then loadPolicy()

        Dim monitorThread As Thread
        Dim startupThread As Thread
        Dim sStatus As String
        Dim errMsg As String

        ' Checked after the listener object is built but before Start, so the port is never bound
        ' for loopback.
        If myIP = "127.0.0.1" Then
            sStatus = "StartLocal-Failed to start. Please check network connection."
            RaiseEvent localServStatus(sStatus)
            Return running
        End If

        ' A fresh session ID is made before viewers can connect and receive it.
        initStenoID()

        Try
            serverSocket.Start()
            running = True
            startupThread = New Thread(AddressOf startup)
            startupThread.Start()
            monitorThread = New Thread(AddressOf monitor)
            monitorThread.Start()
        Catch ex As Exception
            ' running is still False here, so the event tells listeners the server is down.
            errMsg = "Failed to start. Please make sure no other services are using port " + CType(portNo, String) + "."
            MsgBox(errMsg)
            RaiseEvent localServConnected(running)
        End Try

        If running = True Then
            ' markRemoteUsage and markComUsage write into this record, so they belong after a
            ' successful start.
            usageRpt = New LocalUsage
            usageRpt.COMPort = Program.currentCom
            usageRpt.stenoProtocol = Program.currentProt
            usageRpt.hasRemote = Program.currentRemote
            usageRpt.wifi = Program.currentWifi
            usageRpt.ipAddr = myIP
            useReported = False
        End If

        Return running
    End Function 'servStart
    Public Sub markRemoteUsage()
        usageRpt.hasRemote = True
    End Sub
    Public Sub markComUsage(ByVal cport As String)
        usageRpt.COMPort = cport
    End Sub

    ''' <summary>
    ''' Runs on its own thread. When servStop stops the listener, AcceptTcpClient throws; the catch
    ''' calls servStop again and raises localServConnected(False), and the loop ends because running
    ''' is now False.
    ''' </summary>
    Private Sub startup()
        Dim aClient As ClientHandle

        RaiseEvent localServConnected(running)
        RaiseEvent localServStatus("LocalOpened#")
        Do While running
            clientCount += 1
            Try
                clientSocket = serverSocket.AcceptTcpClient()
                aClient = New ClientHandle(clientSocket, Me)
                ' The handler is attached first, so a viewer that sends its password at once is
                ' still reported.
                AddHandler aClient.clientStatus, AddressOf clientStatusHandler
                aClient.startClient(clientCount.ToString())
                SyncLock clientList
                    clientList.Add(aClient)
                End SyncLock
            Catch ex As Exception
                servStop()
                RaiseEvent localServConnected(False)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' running is cleared first so both loops leave on their next check. Authenticated viewers'
    ''' data is stored in the usage record before the summary is built, so it appears in the report.
    ''' Always returns True.
    ''' </summary>
    Public Function servStop() As Boolean
        running = False

        Try
            If serverSocket IsNot Nothing Then
                If clientList.Count > 0 Then
                    Dim clientItem As ClientHandle
                    For Each clientItem In clientSnapshot()
                        clientItem.stopClient()
                        If clientItem.isAuth Then usageRpt.storeClientXml(clientItem.cid, clientItem.dumpData)
                    Next
                End If
                serverSocket.Stop()
            End If
        Catch ex As Exception
            ' Ignore issues on close
        End Try
        SyncLock clientList
            clientList.Clear()
        End SyncLock
        ' servStop is reached from the accept loop's catch, from callers and from getDefaultIP,
        ' at once when stopping the listener ends the accept loop. This flag, checked under the
        ' lock, keeps the summary to one per session.
        SyncLock Me
            If useReported = False Then
                useReported = True
                usageRpt.stamp()
                doReport()
            End If
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Disconnected viewers are gathered from a copy and removed afterwards under the lock, so the
    ''' list never changes during iteration. Only authenticated viewers are stored in the record and
    ''' announced.
    ''' </summary>
    Public Sub monitor()
        Dim passCount As Integer = 0
        Dim clientItem As ClientHandle
        Dim emsg As String
        Dim cid As String
        Dim dumpList As List(Of ClientHandle)

        Do While running
            dumpList = New List(Of ClientHandle)
            If clientList.Count > 0 Then
                For Each clientItem In clientSnapshot()
                    Try
                        If clientItem.connected = False Then
                            dumpList.Add(clientItem)
                            sendCounts = True
                        End If
                    Catch ex As Exception
                        ' Ignore, most likely no longer connected
                    End Try
                Next
            End If
            For Each clientItem In dumpList
                If clientItem.isAuth Then
                    cid = clientItem.cid
                    usageRpt.storeClientXml(cid, clientItem.dumpData)
                    emsg = "LocalClientDisconnected-" + cid + "#"
                    RaiseEvent localServStatus(emsg)
                End If
                SyncLock clientList
                    clientList.Remove(clientItem)
                End SyncLock
            Next

            If sendCounts Then
                sendCounts = False
                ' Keeps the peak: with simulcon 2 and 3 viewers left, simulcon becomes 3; with 1
                ' left it stays 2.
                If usageRpt.simulcon < clientList.Count Then usageRpt.simulcon = clientList.Count
                emsg = "SetStatistic-Local User Connections," + clientList.Count.ToString() + "#"
                RaiseEvent localServStatus(emsg)
            End If

            passCount += 1
            ' Every 15th pass, so history goes out roughly every 1.5 s plus the time each pass
            ' takes.
            If (passCount Mod 15 = 0) Then
                histLoader()
                passCount = 0
            End If

            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' A copy of the viewer list, taken under the lock that the accept and monitor threads hold
    ''' while they change it.
    ''' </summary>
    Private Function clientSnapshot() As ClientHandle()
        SyncLock clientList
            Return clientList.ToArray()
        End SyncLock
    End Function

    ''' <summary>
    ''' Builds an XML list from each viewer's liveClientSimple text; with no viewers the result is
    ''' the header and an empty Clients element.
    ''' </summary>
    Public Function liveLocalStats() As String
        Dim clientItem As ClientHandle
        Dim retStuff As StringBuilder
        Dim liveSimple As String

        retStuff = New StringBuilder
        retStuff.Append("<?xml version=""1.0""?>" & ControlChars.CrLf & "<Clients>" & ControlChars.CrLf)

        For Each clientItem In clientSnapshot()
            liveSimple = clientItem.liveClientSimple
            retStuff.Append(liveSimple)
        Next
        retStuff.Append("</Clients>")

        Return retStuff.ToString
    End Function
    ''' <summary>
    ''' Sends the whole buffer to each connected viewer without the latest text and adds its full
    ''' length to btsOut each time. A viewer that throws is skipped without stopping the rest.
    ''' </summary>
    Private Sub histLoader()
        Dim clientItem As ClientHandle

        For Each clientItem In clientSnapshot()
            Try
                If clientItem.connected And clientItem.hasLatest = False Then
                    clientItem.loadHistory(hstBuf.ToArray())
                    btsOut += hstBuf.Count
                End If
            Catch ex As Exception
                ' Ignore
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Converts once for all viewers. Only viewers that already have the latest text get the bytes
    ''' here; the others get them later through hstBuf, which is appended after sending.
    ''' </summary>
    Public Sub distrib(ByVal stuff As Byte())
        Dim data As Byte() = latin1ToUtf8(stuff)
        Dim clientItem As ClientHandle

        For Each clientItem In clientSnapshot()
            Try
                If clientItem.connected And clientItem.hasLatest Then
                    clientItem.receiveData(data)
                    btsOut += data.Length
                End If
            Catch ex As Exception
                ' Ignore
            End Try
        Next
        hstBuf.AddRange(data)
    End Sub

    ''' <summary>
    ''' Empties the history and issues a new session ID, then sends the marker to every connected
    ''' viewer whatever its hasLatest state, and restarts the byte count.
    ''' </summary>
    Public Sub clearText()
        Dim clientItem As ClientHandle
        Dim resetMarker As String = "[ReSeT]"
        Dim data As Byte() = Encoding.ASCII.GetBytes(resetMarker)

        hstBuf.Clear()
        initStenoID()
        For Each clientItem In clientSnapshot()
            If clientItem.connected Then
                clientItem.receiveData(data)
                clientItem.resetSteno()
            End If
        Next

        btsOut = 0
    End Sub

    ''' <summary>
    ''' Sorts status text by substring: text containing "ient accept" counts a connection and
    ''' forwards everything before its first space, so "7 client accepted" gives
    ''' "LocalClientConnected-7#". Otherwise text containing "lientId&gt;" is forwarded as XML
    ''' details; other text is dropped.
    ''' </summary>
    Private Sub clientStatusHandler(ByVal sts As String)
        Dim emsg As String
        Dim posid = sts.IndexOf("lientId>")
        Dim posEnd As Integer

        If sts.IndexOf("ient accept") > -1 Then
            sendCounts = True
            usageRpt.addConn()
            posEnd = sts.IndexOf(" "c, 0)
            emsg = "LocalClientConnected-" + sts.Substring(0, posEnd) + "#"
            RaiseEvent localServStatus(emsg)
        ElseIf posid > -1 Then
            emsg = "LocalClientDetails-" + "<?xml version=""1.0""?>" + sts + "#"
            RaiseEvent localServStatus(emsg)
        End If
    End Sub

    Private Sub loadPolicy()
        Dim filename As String = My.Application.Info.DirectoryPath + "\socketpolicy.xml"
        Dim reader As StreamReader = New StreamReader(filename)
        policyxml = reader.ReadToEnd()
        reader.Close()
    End Sub

    ''' <summary>
    ''' Lists the host's IPv4 addresses except those starting "127.0.0". If the current myIP is no
    ''' longer among them, ipAuto returns to 1 so getDefaultIP chooses automatically.
    ''' </summary>
    Public Sub buildIPList()
        Dim hostName As String = Dns.GetHostName()
        Dim hostInfo As IPHostEntry = Dns.GetHostEntry(hostName)
        Dim hostAddr As IPAddress() = hostInfo.AddressList
        Dim defaultIP As String
        Dim i, alen, defaultType As Integer
        Dim usingDefault As Boolean

        ipAddressList = New List(Of IPAddress)
        defaultType = 0
        defaultIP = ""
        usingDefault = False

        alen = hostAddr.GetUpperBound(0)
        If alen > -1 Then
            For i = 0 To alen
                If hostAddr(i).AddressFamily = AddressFamily.InterNetwork Then
                    If hostAddr(i).ToString.Substring(0, 7) = "127.0.0" Then Continue For
                    ipAddressList.Add(hostAddr(i))
                    If hostAddr(i).ToString = myIP Then usingDefault = True
                    If defaultType < 1 Then defaultIP = hostAddr(i).ToString
                    If defaultIP.Substring(0, 7) = "10.10.1" Then defaultType = 1
                End If
            Next
        End If

        If usingDefault = False Then ipAuto = 1

        Dim sStatus As String
        sStatus = "GetIP-"
        If ipAddressList.Count > 0 Then
            If defaultIP = myIP Then
                sStatus = sStatus + myIP
            Else
                ' getDefaultIP may stop a running server when it changes the address.
                sStatus = sStatus + getDefaultIP()
            End If
            sStatus = sStatus + "-" + showIPList() + "#"
        Else
            sStatus = sStatus + "Error. No network detected#"
        End If
        RaiseEvent localServStatus(sStatus)
    End Sub

    Private Function showIPList() As String
        Dim addr As IPAddress
        Dim stringIP As String
        Dim theList As String = ""

        For Each addr In ipAddressList
            stringIP = addr.ToString
            ' Adds a comma once the text holds an address, giving "a,b,c".
            If theList.Length > 1 Then theList += ","
            theList += stringIP
        Next
        Return theList
    End Function

    Public Function selectLocalIP(ByVal prefer As String) As Boolean
        Dim retVal As Boolean = False
        Dim addr As IPAddress
        Dim stringIP As String
        Dim sStatus As String

        If running Then Return retVal
        If prefer = "0.0.0.0" Then
            ipAuto = 1
            myIP = getDefaultIP()
            retVal = True
        Else
            For Each addr In ipAddressList
                stringIP = addr.ToString
                If stringIP = prefer Then
                    myIPAddress = addr
                    myIP = stringIP
                    ipAuto = 0
                    retVal = True
                End If
            Next
        End If

        If retVal = True Then
            sStatus = "GetIP-" + myIP + "-" + showIPList() + "#"
            RaiseEvent localServStatus(sStatus)
        End If
        Return retVal
    End Function
    Private Function getDefaultIP() As String
        Dim testIP As String = ""
        Dim pickAddr As IPAddress = myIPAddress
        Dim defaultIP As String = ""
        Dim defaultType As Integer = 0
        Dim routerPrefix As String = "10.10.10"
        Dim ownPrefix As String = "00.00.00"
        Dim addr As IPAddress

        If ipAuto < 1 Then ownPrefix = myIP.Substring(0, 8)
        If ipAuto > 0 Then
            For Each addr In ipAddressList
                testIP = addr.ToString
                If testIP.Substring(0, 8) = routerPrefix Then
                    pickAddr = addr
                    defaultIP = testIP
                ElseIf defaultIP.Length < 1 Then
                    pickAddr = addr
                    defaultIP = testIP
                End If
            Next
        Else
            For Each addr In ipAddressList
                testIP = addr.ToString
                If testIP.Substring(0, 8) = ownPrefix Then
                    pickAddr = addr
                    defaultIP = testIP
                    defaultType = 1
                ElseIf testIP.Substring(0, 8) = routerPrefix And defaultType < 1 Then
                    pickAddr = addr
                    defaultIP = testIP
                ElseIf defaultIP.Length < 1 Then
                    pickAddr = addr
                    defaultIP = testIP
                End If
            Next
        End If

        defaultIP = pickAddr.ToString
        ' A running server is stopped because the listener is bound to the old address; the caller
        ' must start it again.
        If myIP <> defaultIP Then
            If running Then servStop()
            myIPAddress = pickAddr
            myIP = defaultIP
        End If
        Return myIP
    End Function

    ''' <summary>
    ''' Bytes from 128 up become a two-byte UTF-8 pair: 0xC0 Or (b &gt;&gt; 6), then 0x80 Or (b And
    ''' 0x3F). For example 0xE9 gives 0xC3 0xA9. Bytes below 128 pass through unchanged, and the
    ''' output is at most twice the input length.
    ''' </summary>
    Private Function latin1ToUtf8(ByVal data As Byte()) As Byte()
        Dim nB As Byte
        Dim nBs As Byte
        Dim gtBytes As New List(Of Byte)

        For i As Integer = 0 To data.Length - 1
            If data(i) >= 128 Then
                ' Shift binds tighter than Or, so this is 0xC0 Or (b >> 6), which is 0xC2 or 0xC3
                ' for bytes 128 to 255.
                nB = (&HC0 Or data(i) >> 6)
                gtBytes.Add(nB)
                ' And binds tighter than Or, keeping the low six bits under the 0x80 continuation
                ' mark.
                nBs = (&H80 Or data(i) And &H3F)
                gtBytes.Add(nBs)
            Else
                gtBytes.Add(data(i))
            End If
        Next

        Return gtBytes.ToArray
    End Function

    ''' <summary>
    ''' Builds "lc_" plus the hex hash of the current time text, the MD5 of password:exportCode, and
    ''' the assembly version, joined by colons. Run on each start and each clearText, so only the
    ''' first part changes unless the password or export code does.
    ''' </summary>
    Private Sub initStenoID()
        Dim cliPre As String = "lc_"
        Dim salt As Integer
        Dim uid As String
        Dim str2 As String = lcNetPass + ":" + lcNetExport


        salt = DateTime.Now.ToString.GetHashCode
        uid = cliPre + salt.ToString("x")
        stenoID = uid + ":" + md5hash(str2) + ":" + Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
    End Sub

    ''' <summary>
    ''' Returns 32 lowercase hex characters. ASCII encoding turns non-ASCII characters into '?'
    ''' before hashing.
    ''' </summary>
    Private Function md5hash(ByVal encodeThis As String) As String
        Dim arrByte As Byte()
        Dim arrHash As Byte()
        Dim sb As StringBuilder
        Dim i As Integer
        Dim md As New System.Security.Cryptography.MD5CryptoServiceProvider

        arrByte = Encoding.ASCII.GetBytes(encodeThis)
        arrHash = md.ComputeHash(arrByte)
        sb = New StringBuilder()
        For i = 0 To arrHash.Length - 1
            sb.Append(arrHash(i).ToString("x2"))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Skipped when there is no record or the peak stays 0, as in a session no viewer joined.
    ''' Otherwise the record is dropped after the attempt, whatever the outcome.
    ''' </summary>
    Private Sub doReport()
        If usageRpt Is Nothing Then Return
        If usageRpt.simulcon < 1 Then Return
        Dim failName As String = AppDomain.CurrentDomain.BaseDirectory
        ' FileMode.Create overwrites a log with the same session ID; checkOldReports finds these
        ' files by the LocalServ- prefix.
        failName = failName & "LocalServ-" & usageRpt.usageid & ".log"
        Dim summaryXml As String
        Dim postData As String
        Dim rptRet As String

        usageRpt.dataIn = btsIn
        usageRpt.dataOut = btsOut
        summaryXml = usageRpt.dumpXML

        ' The XML is escaped so its characters survive as one form field.
        postData = "data=" + Uri.EscapeDataString(summaryXml)

        rptRet = submitToWeb(postData)
        If rptRet <> "OK" Then
            Try
                Dim stor As New FileStream(failName, FileMode.Create, FileAccess.Write)
                Dim db As Byte() = Encoding.UTF8.GetBytes(summaryXml)
                stor.Write(db, 0, db.Length)
                stor.Close()
            Catch ex As Exception
                ' ignore, do not locally store
            End Try
        End If
        usageRpt = Nothing
    End Sub
    ''' <summary>
    ''' Returns the response body on HTTP 200, otherwise "_FAIL_". GetResponse throws on error
    ''' statuses, so those reach the catch, abort the request and also yield "_FAIL_".
    ''' </summary>
    Private Function submitToWeb(ByVal postData As String) As String
        Dim retStr As String = "_FAIL_"
        Dim sb As StringBuilder = New StringBuilder
        Dim myRqst As WebRequest = WebRequest.Create("https://usage.example/swreg/lsrv.php")

        Try
            myRqst.Method = "POST"
            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(postData)

            myRqst.ContentType = "application/x-www-form-urlencoded"
            myRqst.ContentLength = byteArray.Length

            Dim dataStream As Stream = myRqst.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()

            Using myResp As WebResponse = myRqst.GetResponse()
                Dim myHttps As HttpWebResponse = myResp
                If myHttps.StatusCode = HttpStatusCode.OK Then
                    dataStream = myResp.GetResponseStream()
                    Dim reader As StreamReader = New StreamReader(dataStream)
                    sb.Append(reader.ReadToEnd())
                    reader.Close()
                    dataStream.Close()
                    myResp.Close()
                    retStr = sb.ToString()
                End If
            End Using
        Catch ex As Exception
            myRqst.Abort()
        End Try

        Return retStr
    End Function

    ''' <summary>
    ''' Waits 900 ms, then sends saved logs 500 ms apart, stopping at the first failure so the rest
    ''' wait for a later run.
    ''' </summary>
    Private Sub checkOldReports()
        Threading.Thread.Sleep(900)
        Dim retVal As Boolean
        Dim workDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim files() As String = Directory.GetFiles(workDir, "LocalServ-*")
        If files.Length < 1 Then Return

        For Each file As String In files
            retVal = reSubmitRpt(file)
            If retVal = False Then Exit For
            Threading.Thread.Sleep(500)
        Next
    End Sub

    ''' <summary>
    ''' True when the file is empty or unreadable, so the loop moves on without deleting it; a reply
    ''' of "ok" in any case deletes it and returns True.
    ''' </summary>
    Private Function reSubmitRpt(ByVal rptfile As String) As Boolean
        Dim retVal As Boolean = False
        Dim retStr As String
        Dim xmlData As String = ""
        Dim postData As String

        Try
            Using fs As FileStream = New FileStream(rptfile, FileMode.Open, FileAccess.Read)
                Dim sb As StringBuilder = New StringBuilder
                Dim flen As Long = fs.Length
                Dim obuf(0 To flen - 1) As Byte
                Dim [cbyte] As Integer = 0
                Dim rvar As Integer = flen
                ' Read may return fewer bytes than asked, so it loops until the file is read or
                ' Read returns 0.
                While rvar > 0
                    Dim tbyte As Integer = fs.Read(obuf, [cbyte], rvar)
                    If tbyte = 0 Then Exit While
                    [cbyte] += tbyte
                    rvar -= tbyte
                End While
                xmlData = System.Text.Encoding.UTF8.GetString(obuf)
            End Using
        Catch ex As Exception
            ' Ignore, file not available
        End Try

        If xmlData.Length < 1 Then Return True
        postData = "data=" + Uri.EscapeDataString(xmlData)
        retStr = submitToWeb(postData)
        If retStr.ToLower = "ok" Then
            retVal = True
            Try
                File.Delete(rptfile)
            Catch ex As Exception
                ' Ignore, expect no more savings
            End Try
        End If
        Return retVal
    End Function
End Class 'LocalServer
