Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

' STAND-IN for the FluorineFx library, holding only the members that daldavo's RemoteFMS and
' LiveDepoClient use. Instead of RTMP it speaks the plain line protocol of
' stubs/meetingserver/protocol.md with the meeting server stand-in (stubs/meetingserver).

Namespace FluorineFx

    ''' <summary>An object as the server sends it: its members by name.</summary>
    Public Class ASObject
        Inherits Dictionary(Of String, Object)

        Public Sub New()
        End Sub

        Public Sub New(members As IDictionary(Of String, Object))
            MyBase.New(members)
        End Sub
    End Class

    Public Enum ObjectEncoding
        AMF0 = 0
        AMF3 = 3
    End Enum

End Namespace

Namespace FluorineFx.Net

    Public Delegate Sub ConnectHandler(sender As Object, e As EventArgs)
    Public Delegate Sub DisconnectHandler(sender As Object, e As EventArgs)
    Public Delegate Sub NetStatusHandler(sender As Object, e As NetStatusEventArgs)

    Public Class NetStatusEventArgs
        Inherits EventArgs

        Public Sub New(info As Dictionary(Of String, Object))
            Me.Info = info
        End Sub

        ''' <summary>The status object: level, code, description and, on a rejection, application.</summary>
        Public ReadOnly Property Info As Dictionary(Of String, Object)
    End Class

    ''' <summary>Takes the server's answer to one call.</summary>
    Public Class Responder(Of T)
        Private ReadOnly onResult As Action(Of T)

        ''' <summary>
        ''' The status handler is ignored, so a call that fails on the server never reaches it and
        ''' its responder simply gets no answer; FluorineFx passes such a failure to the status
        ''' handler.
        ''' </summary>
        Public Sub New(result As Action(Of T), status As Action(Of Object))
            onResult = result
        End Sub

        Friend Sub Answer(value As Object)
            If onResult IsNot Nothing Then onResult(CType(value, T))
        End Sub
    End Class

    ''' <summary>
    ''' A connection to the meeting server: one JSON object a line over TCP to the URI's host and
    ''' port. The server's calls are made on Client, its answers handed to the call's Responder.
    ''' </summary>
    Public Class NetConnection
        Private ReadOnly json As New JavaScriptSerializer()
        Private ReadOnly sendLock As New Object()
        Private ReadOnly pending As New Dictionary(Of Integer, Action(Of Object))
        Private socket As TcpClient
        Private writer As StreamWriter
        Private nextId As Integer
        Private isConnected As Boolean

        Public Event OnConnect As ConnectHandler
        Public Event OnDisconnect As DisconnectHandler
        Public Event NetStatus As NetStatusHandler

        ''' <summary>The object whose public methods the server calls.</summary>
        Public Property Client As Object
        ''' <summary>
        ''' Stored but never read: every message goes out as one JSON line whatever this is set to,
        ''' while FluorineFx uses it to pick AMF0 or AMF3 encoding.
        ''' </summary>
        Public Property ObjectEncoding As ObjectEncoding
        Public ReadOnly Property Uri As Uri

        Public ReadOnly Property Connected As Boolean
            Get
                Return isConnected
            End Get
        End Property

        ''' <summary>Opens the socket and sends the connect line; the outcome arrives as NetStatus.</summary>
        Public Sub Connect(command As String, ParamArray arguments() As Object)
            _Uri = New Uri(command)
            Dim s As New TcpClient()
            s.Connect(Uri.Host, Uri.Port)
            socket = s
            writer = New StreamWriter(s.GetStream(), New UTF8Encoding(False))
            Send(New Dictionary(Of String, Object) From {{"connect", command}, {"args", arguments}})
            Dim reader As New Thread(AddressOf Receive)
            reader.IsBackground = True
            reader.Start(s)
        End Sub

        Public Sub [Call](Of T)(command As String, responder As Responder(Of T), ParamArray arguments() As Object)
            Dim id As Integer
            SyncLock pending
                nextId += 1
                id = nextId
                If responder IsNot Nothing Then pending(id) = AddressOf responder.Answer
            End SyncLock
            Send(New Dictionary(Of String, Object) From {{"call", command}, {"id", id}, {"args", arguments}})
        End Sub

        Public Sub Close()
            Dim s As TcpClient = socket
            If s IsNot Nothing Then s.Close()
        End Sub

        Private Sub Send(message As Dictionary(Of String, Object))
            Dim line As String = json.Serialize(message)
            SyncLock sendLock
                writer.WriteLine(line)
                writer.Flush()
            End SyncLock
        End Sub

        Private Sub Receive(state As Object)
            Dim s As TcpClient = CType(state, TcpClient)
            Try
                Dim reader As New StreamReader(s.GetStream(), Encoding.UTF8)
                Dim line As String = reader.ReadLine()
                While line IsNot Nothing
                    Dim message As Dictionary(Of String, Object) = CType(json.DeserializeObject(line), Dictionary(Of String, Object))
                    If message.ContainsKey("status") Then
                        Dim info As Dictionary(Of String, Object) = CType(message("status"), Dictionary(Of String, Object))
                        RaiseEvent NetStatus(Me, New NetStatusEventArgs(info))
                        If CStr(info("code")) = "NetConnection.Connect.Success" Then
                            isConnected = True
                            RaiseEvent OnConnect(Me, EventArgs.Empty)
                        End If
                    ElseIf message.ContainsKey("result") Then
                        Dim answer As Action(Of Object) = Nothing
                        SyncLock pending
                            Dim id As Integer = CInt(message("result"))
                            If pending.TryGetValue(id, answer) Then pending.Remove(id)
                        End SyncLock
                        If answer IsNot Nothing Then answer(message("value"))
                    ElseIf message.ContainsKey("call") Then
                        Invoke(CStr(message("call")), CType(message("args"), Object()))
                    End If
                    line = reader.ReadLine()
                End While
            Catch ex As IOException
            Catch ex As ObjectDisposedException
            End Try
            s.Close()
            If socket Is s Then
                isConnected = False
                RaiseEvent OnDisconnect(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>Calls Client's public method of that name, the arguments converted to its parameters.</summary>
        Private Sub Invoke(name As String, arguments() As Object)
            Dim method As MethodInfo = Client.GetType().GetMethod(name)
            If method Is Nothing Then Return
            Dim params() As ParameterInfo = method.GetParameters()
            Dim values(params.Length - 1) As Object
            For i As Integer = 0 To params.Length - 1
                If i < arguments.Length Then
                    values(i) = Convert(arguments(i), params(i).ParameterType)
                ElseIf params(i).IsOptional Then
                    values(i) = params(i).DefaultValue
                End If
            Next
            method.Invoke(Client, values)
        End Sub

        Private Shared Function Convert(value As Object, target As Type) As Object
            If target.IsByRef Then target = target.GetElementType()
            If target Is GetType(ASObject) AndAlso TypeOf value Is Dictionary(Of String, Object) AndAlso Not TypeOf value Is ASObject Then
                Return New ASObject(CType(value, Dictionary(Of String, Object)))
            End If
            If value Is Nothing OrElse target.IsInstanceOfType(value) Then Return value
            If target.IsArray Then
                Dim items() As Object = CType(value, Object())
                Dim result As Array = Array.CreateInstance(target.GetElementType(), items.Length)
                For i As Integer = 0 To items.Length - 1
                    result.SetValue(Convert(items(i), target.GetElementType()), i)
                Next
                Return result
            End If
            Return System.Convert.ChangeType(value, target)
        End Function
    End Class

End Namespace
