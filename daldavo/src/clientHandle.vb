#Region " Imports statements "

Imports System.Net.Sockets
Imports System.Threading
Imports System.Text

#End Region

Public Class ClientHandle

#Region " Class Members "

    ' The socket handler holds the actual socket of the conected client.
    Private clientSocket As TcpClient
    ''' <summary>
    ''' Set only when the client sends the right password; receiveData and loadHistory ignore the
    ''' client until then.
    ''' </summary>
    Private clientAuth As Boolean
    ''' <summary>
    ''' Loop flag for doChat. It is cleared by stopClient, by notify on a write failure and by every
    ''' doChat branch that rejects the client.
    ''' </summary>
    Private gotClient As Boolean
    ''' <summary>
    ''' Set by loadHistory and read through hasLatest; resetSteno clears it only for session
    ''' clients.
    ''' </summary>
    Private up2date As Boolean
    Private myID As String
    Private clientInfo As String
    ''' <summary>
    ''' True while history is being sent; receiveData then queues live bytes in hBuffer instead of
    ''' writing them.
    ''' </summary>
    Private loading As Boolean
    ''' <summary>
    ''' Live bytes held back during loading. It also serves as the lock object shared by receiveData
    ''' and notify.
    ''' </summary>
    Private hBuffer As List(Of Byte)
    ''' <summary>
    ''' History still to send; notify takes bytes from its front.
    ''' </summary>
    Private myHistory As List(Of Byte)
    Private nStream As NetworkStream
    ' The index of the client.
    Private clNo As String
    Private servRef As LocalServer
    ''' <summary>
    ''' Set when the password message carries a &lt;MARKUP_ marker. It selects the session ID as
    ''' preface and lets resetSteno clear up2date.
    ''' </summary>
    Private sendSession As Boolean
    Private cliStart As String
    ''' <summary>
    ''' Stop time, written once by whichever of stopClient or dumpData runs first.
    ''' </summary>
    Private cliStop As String
    Private cliEndpt As String

#End Region

#Region " Properties "

    Public ReadOnly Property connected() As Boolean
        Get
            Return gotClient
        End Get
    End Property

    Public ReadOnly Property cid() As String
        Get
            Return myID
        End Get
    End Property

    Public ReadOnly Property hasLatest() As Boolean
        Get
            Return up2date
        End Get
    End Property

    Public ReadOnly Property isAuth() As Boolean
        Get
            Return clientAuth
        End Get
    End Property

#End Region

#Region " Events "

    ' These events are raised when:
    '
    ' 1. The client connects, disconnects, or receives data from the network
    '   stream. This is used to inform interested objects, forms etc.
    '
    Public Event clientStatus(ByVal sts As String)

#End Region

#Region " Constructor "

    Sub New(ByVal nuSocket As TcpClient, ByRef lsr As LocalServer)
        clientSocket = nuSocket
        clientAuth = False
        gotClient = True
        up2date = False
        sendSession = False
        servRef = lsr
        loading = False
        hBuffer = New List(Of Byte)()
        myHistory = New List(Of Byte)()
        cliStop = ""
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' The id is set before the reader thread starts; each client gets its own thread running
    ''' doChat until gotClient is false.
    ''' </summary>
    Public Sub startClient(ByVal clNum As String)
        Dim chatThread As System.Threading.Thread

        myID = uniqid()
        clNo = clNum
        nStream = clientSocket.GetStream()
        chatThread = New System.Threading.Thread(AddressOf doChat)
        chatThread.Start()
    End Sub

    ''' <summary>
    ''' Can be called more than once; only the first call, or an earlier dumpData, sets the stop
    ''' time.
    ''' </summary>
    Public Sub stopClient()
        gotClient = False
        If nStream IsNot Nothing Then
            nStream.Close()
        End If

        If clientSocket IsNot Nothing Then
            clientSocket.Close()
        End If

        If cliStop.Length < 1 Then
            cliStop = stamp()
        End If
    End Sub

    Public Sub resetSteno()
        If sendSession Then
            up2date = False
        End If
    End Sub

    ''' <summary>
    ''' Order matters: loading is set before the preface is written, so live data arriving during
    ''' the history goes to hBuffer rather than ahead of it.
    ''' </summary>
    Public Sub loadHistory(ByVal data() As Byte)
        Dim hand_preface As String
        Dim prefaceBytes() As Byte
        Dim b As Byte

        If clientAuth = False Then
            Exit Sub
        End If

        loading = True
        up2date = True
        ' The preface is this fixed text, or the server's session ID for session clients, followed
        ' by the protocol name in angle brackets.
        hand_preface = "abcd1234"
        If sendSession Then
            hand_preface = servRef.stenoSessionID
        End If

        hand_preface += "<" + servRef.stenoProtocol + ">"

        prefaceBytes = System.Text.Encoding.UTF8.GetBytes(hand_preface)
        Try
            nStream.Write(prefaceBytes, 0, prefaceBytes.Length)
            nStream.Flush()
        Catch ex As Exception
            Me.stopClient()
            loading = False
            Exit Sub
        End Try

        ' With no history notify is not started, so loading is cleared here and live data is
        ' written directly.
        If data.Length > 0 Then
            Dim historyThread As Thread

            For Each b In data
                myHistory.Add(b)
            Next
            historyThread = New Thread(AddressOf notify)
            historyThread.Start()
        Else
            loading = False
        End If
    End Sub
	Public Function dumpData() As String
        Dim clData As String

        ' Calling this on a live client fixes its stop time at that moment.
        If cliStop.Length < 1 Then
            cliStop = stamp()
        End If

        ' clientInfo is inserted as received, and none of the values are escaped.
        clData = "<Client><ClientId>" + myID + "</ClientId><ip>" + cliEndpt + "</ip><StartTime>" + cliStart + "</StartTime><StopTime>" + cliStop + "</StopTime>" + clientInfo + "</Client>" + vbCrLf

		Return clData
	End Function

    Public Function liveClientSimple() As String
        Dim clData As String

        clData = "<Client><ClientId>" + myID + "</ClientId><ip>" + cliEndpt + "</ip><StartTime>" + cliStart + "</StartTime></Client>" + vbCrLf

        Return clData
    End Function

    Public Function liveClientData() As String
        Dim clData As String

        clData = "<Client><ClientId>" + myID + "</ClientId><ip>" + cliEndpt + "</ip><StartTime>" + cliStart + "</StartTime>" + clientInfo + "</Client>" + vbCrLf

        Return clData
    End Function

#End Region

#Region " Support Functions "

    Private Sub notify()
        Dim bytesToSend() As Byte
        Dim b_hasMore As Boolean
        Dim chunk() As Byte
        Dim cyc_len As Integer

        ' History goes out in chunks of up to 1024 bytes, with a 50 ms pause after each.
        cyc_len = 1024
        b_hasMore = False

        Try
            While myHistory.Count > 0
                If cyc_len > myHistory.Count Then
                    cyc_len = myHistory.Count
                End If

                ' When more bytes follow and the chunk's last byte is above 192, the chunk is
                ' widened by one. For example, 3000 bytes with byte 1023 at 200 sends 1025 bytes
                ' first, then cyc_len drops back to 1024.
                If cyc_len < myHistory.Count AndAlso Convert.ToInt32(myHistory(cyc_len - 1)) > 192 Then
                    cyc_len += 1
                    b_hasMore = True
                End If

                chunk = myHistory.GetRange(0, cyc_len).ToArray()
                nStream.Write(chunk, 0, chunk.Length)
                nStream.Flush()
                System.Threading.Thread.Sleep(50)
                myHistory.RemoveRange(0, cyc_len)
                If b_hasMore Then
                    cyc_len -= 1
                    b_hasMore = False
                End If
            End While
        Catch ex As Exception
            gotClient = False
            Exit Sub
        End Try

        ' receiveData waits while what it buffered is sent, so nothing is left behind when loading
        ' ends.
        SyncLock hBuffer
            If hBuffer.Count > 0 Then
                cyc_len = 1024
                Try
                    While hBuffer.Count > 0
                        If cyc_len > hBuffer.Count Then
                            cyc_len = hBuffer.Count
                        End If

                        chunk = hBuffer.GetRange(0, cyc_len).ToArray()
                        nStream.Write(chunk, 0, chunk.Length)
                        nStream.Flush()
                        System.Threading.Thread.Sleep(50)
                        hBuffer.RemoveRange(0, cyc_len)
                        cyc_len = 1024
                    End While
                Catch ex As Exception

                End Try
            End If

            ' Space then backspace (ASCII 32 and 8) is written after all queued data.
            bytesToSend = New Byte() {32, 8}
            Try
                nStream.Write(bytesToSend, 0, 2)
            Catch ex As Exception
                gotClient = False
            End Try
            ' loading is cleared while the lock is still held, so receiveData cannot queue bytes
            ' after the final flush and leave them unsent.
            loading = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' The lock orders each live write against notify's flush; a failed write stops the client.
    ''' </summary>
    Public Sub receiveData(ByVal data() As Byte)
        If clientAuth = False Then
            Exit Sub
        End If

        SyncLock hBuffer
            If loading Then
                hBuffer.AddRange(data)
            Else
                Try
                    nStream.Write(data, 0, data.Length)
                    nStream.Flush()
                Catch ex As Exception
                    stopClient()
                End Try
            End If
        End SyncLock
    End Sub

    Private Sub doChat()
        ' This method is executed in a new thread for each client
        Dim receivedBytes As Int32    ' Holds the number of bytes incoming to read
        ' The VB array bound makes this buffer one byte longer than ReceiveBufferSize.
        Dim infoBuffer(clientSocket.ReceiveBufferSize) As Byte ' Buffer holding the incoming data
        Dim strReceivedData As String ' Holds the incoming data converted to string
        Dim strMessage As String      ' Holds the message informing the parent of network status
        Dim mesBuffer As Byte()
        Dim strWelcome As String
        Dim hasPass As String
        Dim testPass As String
        Dim infoStart As Integer
        Dim clInfoSt As Integer
        Dim infoEnd As Integer
        Dim markupIdx As Integer

        ' Keep the worker thread alive while the client is connected, for each client
        While gotClient

            ' Used to detect errors
            Try
                ' Read the incoming data 
                receivedBytes = nStream.Read(infoBuffer, 0, clientSocket.ReceiveBufferSize)

                ' Convert the incoming data to string
                strReceivedData = System.Text.Encoding.ASCII.GetString(infoBuffer, 0, receivedBytes)
                clInfoSt = strReceivedData.IndexOf("ClientInfo")

                ' The policy request is checked first and answered with servRef.policy before the
                ' socket closes, even if the same read also holds a password.
                If strReceivedData.IndexOf("policy-file-req") > -1 Then
                    gotClient = False
                    strWelcome = servRef.policy
                    mesBuffer = System.Text.Encoding.ASCII.GetBytes(strWelcome)
                    nStream.Write(mesBuffer, 0, mesBuffer.Length)
                    nStream.Flush()
                    clientSocket.Close()
                ElseIf strReceivedData.IndexOf("pass_") > -1 Then
                    testPass = "pass_" + servRef.password
                    markupIdx = strReceivedData.IndexOf("<MARKUP_")
                    If markupIdx < 0 Then
                        markupIdx = strReceivedData.IndexOf(ControlChars.NullChar)
                        ' Without a marker, nulls become spaces and are trimmed, so "pass_" plus
                        ' the password plus a trailing null still matches testPass.
                        hasPass = strReceivedData.Replace(ControlChars.NullChar, " ")
                        strMessage = hasPass.Trim
                    Else
                        sendSession = True
                        ' With a marker only the text before it is compared, and the client
                        ' switches to session mode.
                        strMessage = strReceivedData.Substring(0, markupIdx)
                    End If

                    If strMessage = testPass Then
                        strMessage = myID + " - client accepted."
                        clientAuth = True
                        ' accepted records the remote address and start time before the status
                        ' event fires.
                        accepted()
                        RaiseEvent clientStatus(strMessage)
                    Else
                        gotClient = False
                        strMessage = myID + " - Invalid password sent."

                        ' Raise event for the parent thread
                        RaiseEvent clientStatus(strMessage)

                        ' Send a message to the client that 
                        ' the login/password is invalid. 
                        mesBuffer = System.Text.Encoding.ASCII.GetBytes(strMessage)
                        nStream.Write(mesBuffer, 0, mesBuffer.Length)
                        nStream.Flush()

                        ' Stop the listener from this side and wait for the client to
                        ' connect again.
                        stopClient()
                    End If
                ElseIf clInfoSt > -1 Then
                    ' For "<ClientInfo>abc</ClientInfo>", clInfoSt is 1, the ">" is at 11 so
                    ' infoStart is 12, and "</ClientInfo" is at 15, giving a length of 3 and the
                    ' text "abc".
                    infoStart = strReceivedData.IndexOf(">", clInfoSt) + 1
                    infoEnd = strReceivedData.IndexOf("</ClientInfo") - infoStart
                    If infoEnd > 0 Then
                        clientInfo = strReceivedData.Substring(infoStart, infoEnd)
                    Else
                        clientInfo = ""
                    End If
                    RaiseEvent clientStatus(Me.liveClientData)
                Else
                    ' Any other message, including an empty read when the peer closes, ends the
                    ' session after sending it back as an invalid request.
                    gotClient = False
                    strMessage = myID + " - " + strReceivedData

                    ' Raise event for the parent thread
                    RaiseEvent clientStatus(strMessage)

                    ' Send a message to the client that 
                    ' the request is invalid. 
                    strWelcome = "Invalid request from " + strMessage
                    mesBuffer = System.Text.Encoding.ASCII.GetBytes(strWelcome)
                    nStream.Write(mesBuffer, 0, mesBuffer.Length)
                    nStream.Flush()

                    ' Stop the listener from this side and wait for the client to
                    ' connect again.
                    stopClient()
                End If
            Catch ex As Exception
                ' The connection has been lost with the client
                ' Stop the client
                stopClient()

                ' The loop then ends, because stopClient has cleared gotClient.
                RaiseEvent clientStatus("Closed socket, client " + clNo)
            End Try

            ' Clear the buffer for the next incoming data
            Array.Clear(infoBuffer, 0, infoBuffer.Length)

            ' Wait 50 ms for new data
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Private Sub accepted()
        Dim ep As System.Net.IPEndPoint

        ' Only the IP address is kept, not the port.
        ep = CType(clientSocket.Client.RemoteEndPoint(), System.Net.IPEndPoint)
        cliEndpt = ep.Address.ToString()

        cliStart = stamp()
	End Sub

    Private Function stamp() As String
        ' The timestamp includes the UTC offset.
        Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss zzz")
    End Function

	' Used to generate an Id for each client
    Public Function uniqid() As String
        ' Hash of the current round-trip timestamp string, written in hexadecimal.
        Return DateTime.Now.ToString("o").GetHashCode.ToString("x")
    End Function

#End Region

End Class
