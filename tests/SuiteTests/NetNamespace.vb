''' <summary>
''' A network namespace of the test's own (needs root): veth interfaces inside it, their peers left
''' up outside, and a hosts file that ip netns exec puts in place of /etc/hosts.
''' </summary>
Public Class NetNamespace
    Implements IDisposable

    Public ReadOnly Name As String = "dd" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly peers As New List(Of String)

    Public Sub New()
        RunCommand("ip", "netns add " & Name)
        RunCommand("ip", "-n " & Name & " link set lo up")
    End Sub

    ''' <summary>Adds an up interface of that name inside, with an address when one is given.</summary>
    Public Sub AddLink(inside As String, Optional address As String = Nothing)
        Dim peer As String = Name & "p" & peers.Count
        Dim temp As String = Name & "i" & peers.Count
        RunCommand("ip", "link add " & temp & " type veth peer name " & peer)
        peers.Add(peer)
        RunCommand("ip", "link set " & temp & " netns " & Name)
        RunCommand("ip", "-n " & Name & " link set " & temp & " name " & inside)
        If address IsNot Nothing Then RunCommand("ip", "-n " & Name & " addr add " & address & "/24 dev " & inside)
        RunCommand("ip", "-n " & Name & " link set " & inside & " up")
        RunCommand("ip", "link set " & peer & " up")
    End Sub

    ''' <summary>Makes this machine's host name resolve to address inside the namespace.</summary>
    Public Sub NameThisHost(address As String)
        Directory.CreateDirectory("/etc/netns/" & Name)
        File.WriteAllText("/etc/netns/" & Name & "/hosts", "127.0.0.1 localhost" & vbLf & address & " " & Net.Dns.GetHostName() & vbLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each peer As String In peers
            Try
                RunCommand("ip", "link del " & peer)
            Catch ex As Exception
            End Try
        Next
        RunCommand("ip", "netns del " & Name)
        If Directory.Exists("/etc/netns/" & Name) Then Directory.Delete("/etc/netns/" & Name, True)
    End Sub

End Class
