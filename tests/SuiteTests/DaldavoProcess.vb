Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' daldavo.exe as its own process, in a folder of the test's own holding a copy of its build, driven
''' through its standard input; its replies (each ending in "#", possibly over several lines) are
''' collected from its standard output.
''' </summary>
Public Class DaldavoProcess
    Implements IDisposable

    Public ReadOnly Folder As String
    Public ReadOnly Replies As New BlockingCollection(Of String)
    Public ReadOnly Seen As New List(Of String)
    Public ReadOnly Errors As New StringBuilder()
    Private ReadOnly proc As Process

    Private pty As Process

    ''' <param name="serial">Gives daldavo a steno machine: a pseudo-terminal pair whose end COM22 is
    ''' the input port of serialinst's bundle (COM23 the output), fed through Feed, and the
    ''' modem-line preload library.</param>
    Public Sub New(Optional env As IDictionary(Of String, String) = Nothing, Optional prepare As Action(Of String) = Nothing,
                   Optional netns As String = Nothing, Optional serial As Boolean = False)
        Folder = CopyOfBuild("daldavo")
        If prepare IsNot Nothing Then prepare(Folder)
        Dim fullEnv As New Dictionary(Of String, String) From {{"SERIAL_SPLITTER_STATE", Path.Combine(Folder, "splitter.txt")}}
        If serial Then
            File.WriteAllText(Path.Combine(Folder, "splitter.txt"), "bundle LiveCloud COM Ports" & vbLf & "port 0 2 COM22" & vbLf & "port 1 2 COM23" & vbLf)
            Dim psi As New ProcessStartInfo("socat", "pty,link=COM22,raw,echo=0 pty,link=feed,raw,echo=0")
            psi.UseShellExecute = False
            psi.WorkingDirectory = Folder
            pty = Process.Start(psi)
            Dim until As DateTime = DateTime.Now.AddSeconds(10)
            While Not (File.Exists(Feed) AndAlso File.Exists(Path.Combine(Folder, "COM22"))) AndAlso DateTime.Now < until
                Threading.Thread.Sleep(50)
            End While
            fullEnv("LD_PRELOAD") = Path.Combine(Folder, "libptyioctl.so")
        End If
        If env IsNot Nothing Then
            For Each kv In env
                fullEnv(kv.Key) = kv.Value
            Next
        End If
        proc = StartMono(Path.Combine(Folder, "daldavo.exe"), "", Folder, fullEnv, netns)
        AddHandler proc.ErrorDataReceived, Sub(s, e)
                                               SyncLock Errors
                                                   Errors.AppendLine(e.Data)
                                               End SyncLock
                                           End Sub
        proc.BeginErrorReadLine()
        Dim reader As New Threading.Thread(Sub()
                                               Dim pending As New StringBuilder()
                                               Dim line As String = proc.StandardOutput.ReadLine()
                                               While line IsNot Nothing
                                                   pending.Append(line)
                                                   If line.EndsWith("#") Then
                                                       Replies.Add(pending.ToString())
                                                       pending.Clear()
                                                   Else
                                                       pending.Append(vbLf)
                                                   End If
                                                   line = proc.StandardOutput.ReadLine()
                                               End While
                                               Replies.CompleteAdding()
                                           End Sub)
        reader.IsBackground = True
        reader.Start()
    End Sub

    ''' <summary>The far end of the steno machine's port: what is written here arrives at COM22.</summary>
    Public ReadOnly Property Feed As String
        Get
            Return Path.Combine(Folder, "feed")
        End Get
    End Property

    ''' <summary>Writes to the steno machine's end of the port, as if typed on the machine.</summary>
    Public Sub WriteToMachine(text As String)
        Using port As New FileStream(Feed, FileMode.Open, FileAccess.Write)
            Dim data As Byte() = Encoding.ASCII.GetBytes(text)
            port.Write(data, 0, data.Length)
        End Using
    End Sub

    Public Sub Send(command As String)
        proc.StandardInput.WriteLine(command)
        proc.StandardInput.Flush()
    End Sub

    ''' <summary>Waits for the next reply that starts with prefix; the replies before it stay in Seen.</summary>
    Public Function Expect(prefix As String, Optional seconds As Integer = 15) As String
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Dim reply As String = Nothing
        While Replies.TryTake(reply, CInt(Math.Max(0, (until - DateTime.Now).TotalMilliseconds)))
            Seen.Add(reply)
            If reply.StartsWith(prefix) Then Return reply
        End While
        Throw New Xunit.Sdk.XunitException("no reply starting with '" & prefix & "'; seen:" & vbLf & String.Join(vbLf, Seen))
    End Function

    ''' <summary>Sends a command and returns its reply.</summary>
    Public Function Ask(command As String, Optional prefix As String = Nothing) As String
        Send(command)
        Return Expect(If(prefix, command.Split("-"c)(0)))
    End Function

    ''' <summary>The address the viewer server uses, from the GetIP line.</summary>
    Public Function LocalAddress() As String
        Dim getIp As String = Seen.FirstOrDefault(Function(r) r.StartsWith("GetIP-"))
        If getIp Is Nothing Then getIp = Expect("GetIP-")
        Return getIp.Split("-"c)(1)
    End Function

    Public Function WaitForExit(seconds As Integer) As Boolean
        Return proc.WaitForExit(seconds * 1000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not proc.HasExited Then
                Send("Quit")
                If Not proc.WaitForExit(5000) Then proc.Kill()
            End If
        Catch ex As Exception
        End Try
        If pty IsNot Nothing AndAlso Not pty.HasExited Then pty.Kill()
    End Sub

End Class

''' <summary>A local viewer: connects to daldavo's viewer server and keeps what it is sent.</summary>
Public Class Viewer
    Implements IDisposable

    Private ReadOnly client As TcpClient
    Private ReadOnly received As New List(Of Byte)

    Public Sub New(address As String, greeting As String)
        client = New TcpClient(address, 8181)
        Dim data As Byte() = Encoding.ASCII.GetBytes(greeting)
        client.GetStream().Write(data, 0, data.Length)
        Dim reader As New Threading.Thread(Sub()
                                               Dim buf(4095) As Byte
                                               Try
                                                   Dim n As Integer = client.GetStream().Read(buf, 0, buf.Length)
                                                   While n > 0
                                                       SyncLock received
                                                           received.AddRange(buf.Take(n))
                                                       End SyncLock
                                                       n = client.GetStream().Read(buf, 0, buf.Length)
                                                   End While
                                               Catch ex As Exception
                                               End Try
                                           End Sub)
        reader.IsBackground = True
        reader.Start()
    End Sub

    ''' <summary>What the viewer has been sent, once it holds text, or after the time runs out.</summary>
    Public Function Text(Optional waitFor As String = "", Optional seconds As Integer = 5) As String
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Do
            Dim got As String
            SyncLock received
                got = Encoding.UTF8.GetString(received.ToArray())
            End SyncLock
            If (waitFor.Length > 0 AndAlso got.Contains(waitFor)) OrElse DateTime.Now > until Then Return got
            Threading.Thread.Sleep(50)
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        client.Close()
    End Sub

End Class
