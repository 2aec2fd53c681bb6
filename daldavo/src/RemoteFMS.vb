Imports FluorineFx
Imports FluorineFx.Net

Public Class RemoteFMS
    Event remoteConnStatus(ByVal info As String)
    Event actionStatus(ByVal info As String)


    Private clientHB As System.Threading.Timer

    ''' <summary>
    ''' bConnected is set only by the connect and disconnect handlers; bconnProc is true while a
    ''' Connect call waits for its first status or connect event, and it makes reconnect ticks skip
    ''' so that attempts do not overlap.
    ''' </summary>
    Private bConnected, bconnProc As Boolean 'overall state and must have some state
    Private remoteConnection As FluorineFx.Net.NetConnection
    ''' <summary>
    ''' bUserConn marks a connection the user started, so connectHandler reports StartRemote-Success
    ''' once instead of a reconnect message.
    ''' </summary>
    Private bUserConn As Boolean

    ''' <summary>
    ''' byteCount counts every byte handed to sendRemoteSteno since the last clearRemoteSteno,
    ''' delivered or not.
    ''' </summary>
    Private byteCount As Int32 'keep track of what is in network stash
    ''' <summary>
    ''' myFifo holds the length of each sent chunk in send order, and undelivered holds their bytes
    ''' back to back. Each acknowledgement drops the oldest chunk from both, which keeps them in
    ''' step.
    ''' </summary>
    Private myFifo As System.Collections.Generic.Queue(Of Integer)
    Private undelivered As List(Of Byte)
    Private rspSteno, dontCare As FluorineFx.Net.Responder(Of Object)

    ''' <summary>
    ''' ncTimer drives connection attempts every ten seconds, and ncCount counts the attempts made
    ''' in the current run.
    ''' </summary>
    Private ncTimer As System.Threading.Timer
    Private ncCount As Int32
    ''' <summary>
    ''' successURL keeps the last address that connected, so reconnects reuse it before trying the
    ''' default or failover address.
    ''' </summary>
    Private successURL As String = ""
    Private attemptURL As String
    Dim allUsersList As List(Of RemoteGuestInfo)

    Private statusMsg As String

    Private dskey As String
    Private username As String

    Private stenoType As String
    Private rcmd As String

    Dim myPerms As PermissionsObj
    Dim myInfo As UserInfo
    Private smgr As depoServiceAPI.APIServiceDepo
    Dim ldClient As LiveDepoClient
    Dim connInfo As depoServiceAPI.smConnectInfo

    Delegate Sub gotRejected(ByVal info As String) 'raises a message
    Delegate Sub displayUpdate(ByVal info As String) 'raises a message

    ReadOnly Property status() As String
        Get
            Return statusMsg
        End Get
    End Property

    ReadOnly Property connected() As Boolean
        Get
            Return bConnected
        End Get
    End Property

    ReadOnly Property bytesOut() As Integer
        Get
            Return byteCount
        End Get
    End Property

    ''' <summary>
    ''' Setting the protocol picks the server method used for steno data: "bridge" in any letter
    ''' case selects handleBridgeData, and anything else selects handleStenoDirect. It must be set
    ''' before steno is sent or a connection completes, since both read it.
    ''' </summary>
    Property stenoProtocol() As String
        Get
            Return stenoType
        End Get
        Set(ByVal value As String)
            stenoType = value
            If stenoType.ToLower = "bridge" Then
                rcmd = "handleBridgeData"
            Else
                rcmd = "handleStenoDirect"
            End If
        End Set
    End Property

    Public Sub New()
        ldClient = New LiveDepoClient

        AddHandler ldClient.changeUserCount, AddressOf userDeltaHandler
        AddHandler ldClient.userConnected, AddressOf userAddHandler
        AddHandler ldClient.userDisconnected, AddressOf userDelHandler
        AddHandler ldClient.LDCInfo, AddressOf liveDepoTextHandler
        AddHandler ldClient.receivedAllUsers, AddressOf recvAllUsersObj

        smgr = New depoServiceAPI.APIServiceDepo
        'setup all the responders
        bUserConn = False

        undelivered = New List(Of Byte)
        byteCount = 0
        myFifo = New Queue(Of Integer)

        rspSteno = New FluorineFx.Net.Responder(Of Object)(AddressOf ackHandler, Nothing)
        dontCare = New FluorineFx.Net.Responder(Of Object)(AddressOf resHandler, Nothing)

        allUsersList = New List(Of RemoteGuestInfo)
    End Sub

    ''' <summary>
    ''' A key equal to the last validated one returns True at once with no service call and only
    ''' updates the user name. Otherwise the service is asked for connection info. A result with no
    ''' key raises remoteConnStatus and returns False. A failing call clears the key and throws
    ''' ApplicationException without raising the event.
    ''' </summary>
    Public Function validate(ByVal user As String, ByVal depoKey As String) As Boolean
        If depoKey = dskey Then
            username = user
            Return True
        End If
        dskey = depoKey
        Dim isValid As Boolean = False
        Try
            connInfo = smgr.smgrConnectInfo(dskey)
            If connInfo.dsKey Is Nothing Then
                dskey = ""
                statusMsg = "'" & depoKey & "' is not a valid key."
                Exit Try
            End If
            username = user
            dskey = depoKey
            isValid = True
        Catch ex As System.Exception
            dskey = ""
            statusMsg = "Unable to validate key. Please check your network connection."
            Throw New ApplicationException("No network, unable to validate.")
        End Try
        If Not isValid Then
            RaiseEvent remoteConnStatus(statusMsg)
        End If
        Return isValid
    End Function

    ''' <summary>
    ''' Needs a prior validate that set connInfo. It builds the connection if needed and starts the
    ''' attempt timer in doConnect; the actual Connect happens on the first timer tick.
    ''' </summary>
    Public Sub connectionStart()
        Dim go As Boolean = True
        bUserConn = True
        If connInfo Is Nothing Then
            go = False
            RaiseEvent actionStatus("StartRemote-Failed. Credentials not validated.")
        End If
        If go Then
            initNetConn()
            doConnect()
        End If
    End Sub

    ''' <summary>
    ''' Clearing the user name before Close is what tells disconnectHandler that this drop is
    ''' wanted, so it reports RemoteClosed instead of starting reconnects.
    ''' </summary>
    Public Sub connectionStop()
        bUserConn = True
        If Not bConnected Then
            ' A reconnect under way stops as well, closed as when it gives up.
            If ncTimer IsNot Nothing AndAlso username.Length > 0 Then
                destroyNetConn("Reconnect stopped")
                RaiseEvent actionStatus("RemoteClosed" & "#")
            End If
            Exit Sub
        End If
        username = ""
        successURL = ""
        remoteConnection.Close()
    End Sub

    ''' <summary>
    ''' Bytes are always queued first, even with no connection, so connectHandler can resend them
    ''' later. Example: chunks of 5 then 3 bytes leave myFifo holding 5, 3 and undelivered holding 8
    ''' bytes; the first acknowledgement removes the first 5.
    ''' </summary>
    Public Sub sendRemoteSteno(ByVal stenoBytes() As Byte)
        byteCount += stenoBytes.Length
        myFifo.Enqueue(stenoBytes.Length)
        undelivered.AddRange(stenoBytes)
        If remoteConnection Is Nothing Then Exit Sub
        Try
            If remoteConnection.Connected Then
                ' rspSteno routes the server's reply to ackHandler, which releases this chunk from
                ' the queue; an exception from the call leaves the bytes queued.
                remoteConnection.Call(Of Object)(rcmd, rspSteno, stenoBytes)
            End If
        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' The local count and queue are reset whether or not the server could be told to clear.
    ''' </summary>
    Public Sub clearRemoteSteno()
        If bConnected Then
            remoteConnection.Call(Of Object)("clearSteno", dontCare)
        End If
        Me.byteCount = 0
        myFifo.Clear()
        undelivered.Clear()

    End Sub

    Function getActiveGuestCount() As Int32
        Return ldClient.activeCount
    End Function

    Function getActiveGuestList() As String()
        Return ldClient.activeGuests
    End Function

    ''' <summary>
    ''' Returns an XML declaration followed by an empty Client element when there is no live
    ''' connection or no guest whose ClientId matches; otherwise it returns the guest's xmldump.
    ''' </summary>
    Function sglClientDetails(ByVal clientkey As String) As String
        Dim cli As String = ""
        If remoteConnection Is Nothing Then
            cli = "<Client></Client>"
        ElseIf Not remoteConnection.Connected Then
            cli = "<Client></Client>"
        End If
        If cli.Length > 0 Then
            Return "<?xml version=""1.0""?>" & cli
        End If

        Dim fndindx As Int32 = allUsersList.FindIndex( _
            Function(x As RemoteGuestInfo) x.ClientId.Equals(clientkey))

        If fndindx > -1 Then
            Dim rgi As RemoteGuestInfo = allUsersList(fndindx)
            cli = rgi.xmldump
        Else
            cli = "<Client></Client>"
        End If

        Return "<?xml version=""1.0""?>" & cli
    End Function

    ''' <summary>
    ''' The list is delivered through actionStatus with the ListRemoteUsers- prefix rather than
    ''' returned.
    ''' </summary>
    Sub allClientDetails()
        Dim bxb As New System.Text.StringBuilder
        bxb.Append("<?xml version=""1.0""?>" & vbNewLine & "<Clients>" & vbNewLine)
        For Each cl As RemoteGuestInfo In allUsersList
            Dim s As String = cl.xmldump & vbNewLine
            bxb.Append(s)
        Next
        bxb.Append("</Clients>" & vbNewLine)
        Dim cmd As String = "ListRemoteUsers-" & bxb.ToString
        RaiseEvent actionStatus(cmd)
    End Sub

    Private Sub resHandler(ByVal junk As Object)
        'nothing much to do other than the error handler
    End Sub

    Private Sub errHandler(ByVal err As Object)
    End Sub

    ''' <summary>
    ''' Replaces the whole guest list. Each dictionary key becomes a guest's ConnId, and entries
    ''' lacking ClientType are skipped.
    ''' </summary>
    Private Sub recvAllUsersObj(ByVal allusers As Object)
        Dim allusersDic As Dictionary(Of String, Object) = CType(allusers, Dictionary(Of String, Object))
        allUsersList.Clear()
        For Each kvp As KeyValuePair(Of String, Object) In allusersDic
            Dim guestDic As Dictionary(Of String, Object) = CType(kvp.Value, Dictionary(Of String, Object))
            If Not guestDic.ContainsKey("ClientType") Then Continue For
            Dim thisguest As New RemoteGuestInfo(kvp.Key)
            thisguest.populate(kvp.Value)
            allUsersList.Add(thisguest)
        Next
    End Sub

    ''' <summary>
    ''' Called back by the getSingleUser request from userAddHandler. Answers without an id are
    ''' dropped. A non-empty group name from the live client is attached before the guest is added
    ''' and announced.
    ''' </summary>
    Private Sub recvSingleUser(ByVal userObj As Object)
        Dim userDic As Dictionary(Of String, Object) = CType(userObj, Dictionary(Of String, Object))
        If Not userDic.ContainsKey("id") Then
            Exit Sub
        End If
        Dim thisguest As New RemoteGuestInfo(userDic("id").ToString)
        thisguest.populate(userObj)
        Dim gnam As String = Me.ldClient.findGroup(thisguest.chatGroupID)
        If gnam.Length > 0 Then
            thisguest.chatGroupName = gnam
        End If
        allUsersList.Add(thisguest)
        RaiseEvent actionStatus("RemoteClientConnected-" & thisguest.ClientId)
    End Sub

    ''' <summary>
    ''' The answer arrives asynchronously in recentRemoteHandler.
    ''' </summary>
    Sub recentRemote()
        Dim resp As New FluorineFx.Net.Responder(Of Object)(AddressOf recentRemoteHandler, Nothing)
        remoteConnection.Call(Of Object)("recentAttendees", resp)
    End Sub

    ''' <summary>
    ''' Any cast or lookup failure is reported as RecentRemoteUsers-Failed with the exception
    ''' message instead of a list.
    ''' </summary>
    Private Sub recentRemoteHandler(ByVal res As Object)
        Try
            Dim resobj As Dictionary(Of String, Object) = CType(res, Dictionary(Of String, Object))
            Dim groupnam As String = ""
            Dim bx As System.Text.StringBuilder = New System.Text.StringBuilder
            bx.Append("<?xml version=""1.0""?>" & "<Clients>" & vbNewLine)
            For Each kvp As KeyValuePair(Of String, Object) In resobj
                Dim eachuser As Dictionary(Of String, Object) = CType(kvp.Value, Dictionary(Of String, Object))
                If eachuser.ContainsKey("id") Then
                    'create guest object from each user
                    Dim thisguest As New RemoteGuestInfo(eachuser("id").ToString)
                    thisguest.populate(eachuser)
                    bx.Append(thisguest.xmldump & vbNewLine)
                End If
            Next
            bx.Append("</Clients>")
            Dim x As String = "RecentRemoteUsers-" & bx.ToString
            RaiseEvent actionStatus(x)
        Catch ex As System.Exception
            RaiseEvent actionStatus("RecentRemoteUsers-Failed. " & ex.Message)
        End Try
    End Sub

    Private Sub connectHandler(ByVal sender As Object, ByVal evt As System.EventArgs)
        bConnected = True
        bconnProc = False
        ncCount = 0
        successURL = remoteConnection.Uri.ToString
        ' A due time of 0 with an infinite period fires the attempt timer once more and then stops
        ' it; that tick exits because bConnected is now true.
        ncTimer.Change(0, Threading.Timeout.Infinite)
        If clientHB Is Nothing Then
            ' The heartbeat first fires after one second and then every 13 seconds.
            clientHB = New System.Threading.Timer(AddressOf tickHeartbeat, Nothing, 1000, 13 * 1000)
        Else
            clientHB.Change(1000, 13000)
        End If
        remoteConnection.Call(Of Object)("noStream", dontCare)

        ' Anything still unacknowledged is resent as one call with the dontCare responder, so the
        ' queue is cleared here instead of by ackHandler.
        If myFifo.Count > 0 Then
            If stenoType.ToLower <> "bridge" Then
                remoteConnection.Call(Of Object)("handleStenoDirect", dontCare, undelivered.ToArray)
            Else
                remoteConnection.Call(Of Object)("handleBridgeData", dontCare, undelivered.ToArray)
            End If
            myFifo.Clear()
            undelivered.Clear()
        End If
        If bUserConn Then
            bUserConn = False
            RaiseEvent actionStatus("RemoteOpened" & "#")
            RaiseEvent actionStatus("StartRemote-Success" & "#")
        Else
            RaiseEvent actionStatus("RemoteLog-FMS Reconnected" & "#")
        End If
    End Sub

    ''' <summary>
    ''' A non-empty user name means the drop was not requested, so the attempt timer restarts with a
    ''' ten-second period. After a user stop, the timer is disposed and the connection is dropped so
    ''' the next connectionStart builds a new one.
    ''' </summary>
    Private Sub disconnectHandler(ByVal sender As Object, ByVal evt As System.EventArgs)
        bConnected = False
        ' Stopping the heartbeat this way still fires it once, but tickHeartbeat does nothing
        ' while disconnected.
        If clientHB IsNot Nothing Then clientHB.Change(0, Threading.Timeout.Infinite)
        Dim actionmsg As String
        If username.Length > 0 Then
            ncTimer.Change(0, 10000)
            actionmsg = "RemoteLog-Disconnected. Attempting to reconnect" & "#"
        Else
            bUserConn = False
            actionmsg = "RemoteClosed" & "#"
            If ncTimer IsNot Nothing Then
                ncTimer.Dispose()
            End If
            remoteConnection = Nothing
        End If

        RaiseEvent actionStatus(actionmsg)
    End Sub

    Private Sub statusHandler(ByVal sender As Object, ByVal evt As FluorineFx.Net.NetStatusEventArgs)
        Dim statlevel As String = evt.Info("level").ToString
        Dim statcode As String = evt.Info("code").ToString
        Dim statdesc As String = evt.Info("description").ToString
        Dim logmsg As String, actionmsg As String

        ' Any status event ends the pending attempt, which lets the next reconnect tick try again.
        If bconnProc Then bconnProc = False
        If statcode = "NetConnection.Connect.Rejected" Then
            Dim rejbx As New System.Text.StringBuilder("Unable to connect. ")
            ' A rejection may carry an application object whose message text is appended to the
            ' report.
            If evt.Info.ContainsKey("application") Then
                Dim appmsg As Dictionary(Of String, Object) = _
                    CType(evt.Info("application"), Dictionary(Of String, Object))

                Dim rejectMsg As String = appmsg("message").ToString
                rejbx.Append(rejectMsg)

            End If
            RaiseEvent remoteConnStatus("Connection Rejected. " & rejbx.ToString)
        End If
        logmsg = statlevel & ", Code: " & statcode & ", Desc: " & statdesc & ", Path: " & attemptURL
        actionmsg = "RemoteLog-" & logmsg
        RaiseEvent actionStatus(actionmsg)
    End Sub

    ''' <summary>
    ''' Acknowledgements are taken to arrive in send order: each one removes the oldest queued
    ''' length and that many bytes from the front.
    ''' </summary>
    Private Sub ackHandler(ByVal obj As Object)
        ' clearRemoteSteno may have emptied the queue before this acknowledgement came.
        If myFifo.Count = 0 Then Exit Sub
        Dim bct As Integer = myFifo.Dequeue
        undelivered.RemoveRange(0, bct)
    End Sub

    Private Sub liveDepoTextHandler(ByVal info As String)
        ' When the info text contains this marker, the user name is sent again after 700 ms on a
        ' separate thread.
        If info.IndexOf("ngeDuplicateUserN") > -1 Then
            Dim doname As New System.Threading.Thread(AddressOf resubmitName)
            doname.Start()
        End If
    End Sub

    Private Sub userDeltaHandler(ByVal stat As String)
        Dim actionmsg As String = "SetStatistic-" & stat
        RaiseEvent actionStatus(actionmsg)
    End Sub

    Private Sub resubmitName()
        System.Threading.Thread.Sleep(700)
        remoteConnection.Call(Of Object)("setUserName", dontCare, username)
    End Sub

    Private Sub userAddHandler(ByVal client As String)
        Dim respx As New FluorineFx.Net.Responder(Of Object)(AddressOf recvSingleUser, Nothing)
        remoteConnection.Call(Of Object)("getSingleUser", respx, client)

    End Sub

    Private Sub userDelHandler(ByVal client As String)
        Dim fndindx As Int32 = allUsersList.FindIndex( _
                    Function(x As RemoteGuestInfo) x.ConnId.Equals(client))
        Dim gidx As String = ""
        If fndindx > -1 Then
            gidx = allUsersList(fndindx).ClientId
            allUsersList.RemoveAt(fndindx)
            RaiseEvent actionStatus("RemoteClientDisconnected-" & gidx)
        End If
    End Sub

    Private Sub onConnectStatus(ByVal isConn As Boolean)
        Dim rport As String
        If isConn Then
            rport = "Remote media server connected"
        Else
            rport = "Remote media server disconnected"
        End If
        RaiseEvent remoteConnStatus(rport)
    End Sub

    Private Function getConn(ByVal useFailover As Boolean) As String
        Dim lconn As String
        Dim rport As Int32 = connInfo.Meet_MSDefaultPort
        Dim rprot As String = connInfo.Meet_MSDefaultProtocol
        Dim flport As Int32 = 443
        Dim flprot As String = "rtmps"
        If successURL.Length > 1 Then
            Return successURL
        End If
        If useFailover Then
            lconn = flprot & "://" & _
                connInfo.Meet_MSDomain & ":" & flport.ToString & "/" & _
                connInfo.Meet_MSApplication & "/" & connInfo.Meet_ID
        Else
            lconn = rprot & "://" & _
                connInfo.Meet_MSDomain & ":" & rport.ToString & "/" & _
                connInfo.Meet_MSApplication & "/" & connInfo.Meet_ID
        End If
        Return lconn
    End Function

    Private Sub ncTickHandler(ByVal state As Object)

        Dim msg As String

        ' Ticks do nothing while connected, while an attempt is pending, or past the limit;
        ' destroyNetConn sets ncCount to 64 to silence late ticks.
        If bConnected Or ncCount > 32 Or bconnProc Then
            Exit Sub
        End If
        If remoteConnection Is Nothing Then
            initNetConn()
        End If
        ' Only the first attempt of a run uses the default address; later attempts use failover
        ' unless successURL is set.
        If (ncCount < 1) Then
            attemptURL = getConn(False)
        Else
            attemptURL = getConn(True)
        End If
        Try
            bconnProc = True
            remoteConnection.Connect(attemptURL, myInfo)
        Catch ex As System.Exception
            bconnProc = False
            msg = "Net connection failed. " & ex.Message
            RaiseEvent remoteConnStatus(msg)
            remoteConnection.Close()
        End Try
        ncCount += 1
        ' With the first tick at 100 ms and a ten-second period, the 32nd attempt comes about 310
        ' seconds in and raises ncCount to 32. The code then gives up here, clearing the
        ' credentials and reporting RemoteClosed.
        If ncCount > 31 Then
            username = ""
            dskey = ""
            successURL = ""
            If remoteConnection IsNot Nothing Then
                remoteConnection.Close()
            End If
            RaiseEvent actionStatus("RemoteLog-Disconnected. Failed to reconnect. Path " & attemptURL)
            ncTimer.Dispose()
            RaiseEvent actionStatus("RemoteClosed" & "#")
        End If
    End Sub

    ''' <summary>
    ''' Runs on a timer thread and tells the server the client is still present only while
    ''' connected.
    ''' </summary>
    Private Sub tickHeartbeat(ByVal state As Object)
        If bConnected Then
            remoteConnection.Call(Of Object)("stillHere", dontCare)
        End If
    End Sub

    ''' <summary>
    ''' UserInfo travels as the connect argument on every attempt. Any earlier attempt timer is
    ''' disposed, so only one timer drives connects.
    ''' </summary>
    Private Sub doConnect()
        Dim connstr As String, msg As String

        myPerms = New PermissionsObj

        myInfo = New UserInfo(username)
        myInfo.Permissions = myPerms

        myInfo.dsKey = connInfo.dsKey.ToLower
        myInfo.phpsession = mySessionID()
        myInfo.MeetID = connInfo.Meet_ID
        myInfo.edge = connInfo.Meet_MSDomain

        connstr = getConn(False)
        msg = "Connecting to: " & connstr
        RaiseEvent remoteConnStatus(msg)
        ncCount = 0
        If ncTimer IsNot Nothing Then ncTimer.Dispose()
        ncTimer = New System.Threading.Timer(AddressOf ncTickHandler, myInfo, 100, 10000)

    End Sub

    ''' <summary>
    ''' Draws 4 random bytes and rejects values at or above limit, so that rv Mod span is uniform.
    ''' span is 898989, so the number runs from 101010 to 999998.
    ''' </summary>
    Private Function mySessionID() As String
        Dim span As UInteger = 999999UI - 101010UI
        Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod span)
        Dim buf(3) As Byte
        Dim rv As UInteger
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
            Do
                rng.GetBytes(buf)
                rv = BitConverter.ToUInt32(buf, 0)
            Loop While rv >= limit
        End Using
        Dim ssid As String = "directSession_" & (101010UI + (rv Mod span)).ToString
        Return ssid
    End Function

    ''' <summary>
    ''' Does nothing if a connection object already exists, so handlers are attached once per
    ''' object. ldClient is set as the client whose methods the server invokes, and AMF0 encoding is
    ''' used.
    ''' </summary>
    Private Sub initNetConn()
        If remoteConnection IsNot Nothing Then
            Exit Sub
        End If
        remoteConnection = New FluorineFx.Net.NetConnection
        remoteConnection.Client = ldClient
        remoteConnection.ObjectEncoding = ObjectEncoding.AMF0

        AddHandler remoteConnection.OnConnect, New FluorineFx.Net.ConnectHandler(AddressOf connectHandler)
        AddHandler remoteConnection.NetStatus, New NetStatusHandler(AddressOf statusHandler)
        AddHandler remoteConnection.OnDisconnect, New FluorineFx.Net.DisconnectHandler(AddressOf disconnectHandler)
    End Sub

    ''' <summary>
    ''' Setting ncCount to 64 makes ncTickHandler return on any tick already queued. The cleared
    ''' user name makes any resulting disconnect report a closing rather than start a reconnect.
    ''' </summary>
    Private Sub destroyNetConn(ByVal msg As String)
        ncCount = 64
        ncTimer.Dispose()
        username = ""
        RaiseEvent remoteConnStatus(msg)
        If remoteConnection IsNot Nothing Then
            remoteConnection.Close()
        End If
    End Sub

End Class
