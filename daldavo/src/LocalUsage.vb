' Gathers one local server session's usage figures (times, license, settings, byte counts,
' connection counts and per-viewer XML) and renders them as a LocalSummary XML document.
' LocalServer makes one per started session, updates it through the properties, addConn and
' storeClientXml while viewers come and go, then calls stamp and dumpXML when it stops.
Imports System.Text

Public Class LocalUsage
    ''' <summary>
    ''' Set when the record is made, which is when servStart succeeds; the format includes the UTC
    ''' offset.
    ''' </summary>
    Private tmStart As String = getNow()
    Private tmStop As String
    Private lcid As String
    Private usetime As String
    Private xmldata As String
    Private sProtocol As String
    Private _comport As String
    Private myip As String
    Private useWifi As Boolean
    Private rmtEnabled As Boolean
    Private bytesIn As Integer
    Private bytesOut As Long
    Private concurrent As Integer
    Private ttlconn As Integer
    ''' <summary>
    ''' Per-viewer XML keyed by viewer id; Hashtable order is not insertion order, so the clients
    ''' appear in no fixed sequence.
    ''' </summary>
    Private pvpairs As Hashtable = New Hashtable


    Public Property simulcon As Integer
        Get
            Return concurrent
        End Get
        Set(value As Integer)
            concurrent = value
        End Set
    End Property
    Public ReadOnly Property usageid As String
        Get
            Return usetime
        End Get
    End Property
    Public Property stenoProtocol As String
        Get
            Return sProtocol
        End Get
        Set(value As String)
            sProtocol = value
        End Set
    End Property
    Public Property COMPort As String
        Get
            Return _comport
        End Get
        Set(value As String)
            _comport = value
        End Set
    End Property

    Public Property ipAddr As String
        Get
            Return myip
        End Get
        Set(value As String)
            myip = value
        End Set
    End Property
    Public Property wifi As Boolean
        Get
            Return useWifi
        End Get
        Set(value As Boolean)
            useWifi = value
        End Set
    End Property
    Public Property hasRemote As Boolean
        Get
            Return rmtEnabled
        End Get
        Set(value As Boolean)
            rmtEnabled = value
        End Set
    End Property
    Public Property dataIn As Integer
        Get
            Return bytesIn
        End Get
        Set(value As Integer)
            bytesIn = value
        End Set
    End Property
    Public Property dataOut As Long
        Get
            Return bytesOut
        End Get
        Set(value As Long)
            bytesOut = value
        End Set
    End Property

    Public Sub New()
        lcid = fetchLicense()
        ' Hex of the hash of the current time text; it is the SessionID and names the failure log
        ' file.
        usetime = DateTime.Now.ToString().GetHashCode.ToString("x")
        sProtocol = ""
        COMPort = ""
        myip = ""
        useWifi = False
        rmtEnabled = False
    End Sub

    Public Sub stamp()
        tmStop = getNow()
    End Sub

    Public Sub addConn()
        ttlconn += 1
    End Sub

    ''' <summary>
    ''' Replaces an earlier fragment for the same id, so a viewer stored at disconnect and again at
    ''' stop appears once. Always returns False.
    ''' </summary>
    Public Function storeClientXml(ByVal cid As String, ByVal xml As String) As Boolean
        If pvpairs.ContainsKey(cid) Then pvpairs.Remove(cid)
        pvpairs.Add(cid, xml)
        Return False
    End Function

    ''' <summary>
    ''' Concatenates the fields as tags under LocalSummary and keeps the result in xmldata. BytesIn
    ''' has no line break after it, so BytesOut follows on the same line.
    ''' </summary>
    Public Function dumpXML() As String
        Dim sL As StringBuilder = New StringBuilder
        Dim [partial] As String
        Dim la As String = lcid
        Dim larr As String()
        Dim ndx As Integer
        Dim clientEntry As DictionaryEntry
        Dim ver As String

        [partial] = "<SessionID>" + usetime + "</SessionID>" + ControlChars.CrLf
        sL.Append([partial])

        ' The license element holds only the text after the last comma: "a,b,c" gives "c", and
        ' text without commas is used whole.
        larr = la.Split(Convert.ToChar(","))
        ndx = larr.Length - 1
        If ndx > -1 Then
            [partial] = "<License>" + larr(ndx) + "</License>" + ControlChars.CrLf
        Else
            [partial] = "<License>" + lcid + "</License>" + ControlChars.CrLf
        End If
        sL.Append([partial])

        ver = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        [partial] = "<Core>" + ver + "</Core>" + ControlChars.CrLf
        sL.Append([partial])

        sL.Append("<Protocol>" + sProtocol + "</Protocol>" + ControlChars.CrLf)
        sL.Append("<COMPort>" + COMPort + "</COMPort>" + ControlChars.CrLf)
        sL.Append("<LocalIP>" + myip + "</LocalIP>" + ControlChars.CrLf)

        [partial] = "false"
        If useWifi Then [partial] = "true"
        sL.Append("<WiFiEnabled>" + [partial] + "</WiFiEnabled>" + ControlChars.CrLf)
        [partial] = "false"
        If rmtEnabled Then [partial] = "true"
        sL.Append("<Remote>" + [partial] + "</Remote>" + ControlChars.CrLf)

        sL.Append("<BytesIn>" + CType(bytesIn, String) + "</BytesIn>")
        sL.Append("<BytesOut>" + CType(bytesOut, String) + "</BytesOut>" + ControlChars.CrLf)
        [partial] = "<SessionStart>" + tmStart + "</SessionStart><SessionStop>" + tmStop + "</SessionStop>" + ControlChars.CrLf
        sL.Append([partial])
        [partial] = "<MaxSimultaneousConnections>" + CType(concurrent, String) + "</MaxSimultaneousConnections>" + ControlChars.CrLf
        sL.Append([partial])
        [partial] = "<TotalConnections>" + CType(ttlconn, String) + "</TotalConnections>" + ControlChars.CrLf
        sL.Append([partial])
        sL.Append("<Clients>" + ControlChars.CrLf)

        For Each clientEntry In pvpairs
            [partial] = clientEntry.Value
            sL.Append([partial])
        Next
        sL.Append("</Clients>" + ControlChars.CrLf)

        xmldata = "<?xml version=""1.0"" encoding=""UTF-8""?>" + ControlChars.CrLf + "<LocalSummary>" + ControlChars.CrLf + sL.ToString + "</LocalSummary>" + ControlChars.CrLf
        Return xmldata
    End Function

    ''' <summary>
    ''' Local time with its offset, so stop and start times can be compared across zones.
    ''' </summary>
    Private Function getNow() As String
        Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss zzz")
    End Function
End Class
