''' <summary>
''' Holds one remote guest's details, filled from a server dictionary by populate and rendered by
''' xmldump as a single Client XML element for the guest lists and events in RemoteFMS. The
''' constructor argument is kept as ConnId, which is used to find a guest on disconnect, while
''' ClientId returns the dsKey read by populate, which is used to look guests up by key. Every text
''' field starts empty, so xmldump works on a guest that was never populated.
''' </summary>
Public Class RemoteGuestInfo
    Private rgi_cid As String
    Private rgi_name As String
    Private rgi_browser As String
    Private rgi_fpver As String
    Private rgi_ipaddr As String
    Private rgi_os As String
    Private rgi_dcgid As Int32
    Private rgi_clienttype As String

    Private rgi_tmstart As String
    Private rgi_tmstop As String
    Private rgi_dskey As String
    Private rgi_group As String

    ReadOnly Property ClientId() As String
        Get
            ' Returns the dsKey field, not the constructor argument; it stays empty until populate
            ' gets that far.
            Return rgi_dskey
        End Get
    End Property

    ReadOnly Property ConnId() As String
        Get
            Return rgi_cid
        End Get
    End Property

    Property UserName() As String
        Get
            Return rgi_name
        End Get
        Set(ByVal value As String)
            rgi_name = value
        End Set
    End Property

    Property Browser() As String
        Get
            Return rgi_browser
        End Get
        Set(ByVal value As String)
            rgi_browser = value
        End Set
    End Property

    Property FPVersion() As String
        Get
            Return rgi_fpver
        End Get
        Set(ByVal value As String)
            rgi_fpver = value
        End Set
    End Property

    Property ip() As String
        Get
            Return rgi_ipaddr
        End Get
        Set(ByVal value As String)
            rgi_ipaddr = value
        End Set
    End Property

    Property OS() As String
        Get
            Return rgi_os
        End Get
        Set(ByVal value As String)
            rgi_os = value
        End Set
    End Property

    Property chatGroupID() As Int32
        Get
            Return rgi_dcgid
        End Get
        Set(ByVal value As Int32)
            rgi_dcgid = value
        End Set
    End Property

    Property chatGroupName() As String
        Get
            Return rgi_group
        End Get
        Set(ByVal value As String)
            rgi_group = value
        End Set
    End Property

    Property ClientType() As String
        Get
            Return rgi_clienttype
        End Get
        Set(ByVal value As String)
            rgi_clienttype = value
        End Set
    End Property

    Property StartTime() As String
        Get
            Return rgi_tmstart
        End Get
        Set(ByVal value As String)
            rgi_tmstart = value
        End Set
    End Property

    Public Sub New(ByVal cid As String)
        rgi_cid = cid
        rgi_name = ""
        rgi_browser = ""
        rgi_fpver = ""
        rgi_ipaddr = ""
        rgi_os = ""
        rgi_dcgid = 0
        rgi_clienttype = ""
        rgi_tmstart = ""
        rgi_tmstop = ""
        rgi_dskey = ""
        rgi_group = ""
    End Sub

    ''' <summary>
    ''' Text fields are escaped for XML. chatGroupID is an integer and the times come from
    ''' fmsUnixtime, so those are written as they are. chatGroupName and StopTime appear only when
    ''' they are non-empty.
    ''' </summary>
    Function xmldump() As String
        Dim bx As New System.Text.StringBuilder("<Client>")

        bx.Append("<ClientId>" & System.Security.SecurityElement.Escape(rgi_dskey) & "</ClientId>")
        bx.Append("<UserName>" & System.Security.SecurityElement.Escape(rgi_name) & "</UserName>")
        bx.Append("<Browser>" & System.Security.SecurityElement.Escape(rgi_browser) & "</Browser>")
        bx.Append("<FPVersion>" & System.Security.SecurityElement.Escape(rgi_fpver) & "</FPVersion>")
        bx.Append("<ip>" & System.Security.SecurityElement.Escape(rgi_ipaddr) & "</ip>")
        bx.Append("<OS>" & System.Security.SecurityElement.Escape(rgi_os) & "</OS>")
        bx.Append("<chatGroupID>" & rgi_dcgid & "</chatGroupID>")
        If rgi_group.Length > 0 Then
            bx.Append("<chatGroupName>" & System.Security.SecurityElement.Escape(rgi_group) & "</chatGroupName>")
        End If
        bx.Append("<ClientType>" & System.Security.SecurityElement.Escape(rgi_clienttype) & "</ClientType>")
        bx.Append("<StartTime>" & rgi_tmstart & "</StartTime>")
        If rgi_tmstop.Length > 0 Then
            bx.Append("<StopTime>" & rgi_tmstop & "</StopTime>")
        End If
        bx.Append("</Client>")

        Return bx.ToString
    End Function

    ''' <summary>
    ''' Fields are read in order inside one Try. A missing key or a bad conversion stops there
    ''' silently, keeping the fields read before it and leaving the rest at their earlier values.
    ''' tmstop is optional and is read only when present.
    ''' </summary>
    Sub populate(ByVal dataIn As Object)
        Dim datadic As Dictionary(Of String, Object) = CType(dataIn, Dictionary(Of String, Object))
        Try
            rgi_name = datadic("UserName").ToString
            rgi_browser = datadic("Browser").ToString
            rgi_clienttype = datadic("ClientType").ToString
            rgi_dcgid = Convert.ToInt32(datadic("chatGroupID"))
            rgi_fpver = datadic("FPVersion").ToString
            rgi_ipaddr = datadic("ip").ToString
            rgi_os = datadic("OS").ToString
            rgi_dskey = datadic("dsKey").ToString
            Dim ftm As Double = Convert.ToDouble(datadic("tmjoined"))
            rgi_tmstart = fmsUnixtime(ftm)
            If datadic.ContainsKey("tmstop") Then
                ftm = Convert.ToDouble(datadic("tmstop"))
                rgi_tmstop = fmsUnixtime(ftm)
            End If
        Catch ex As System.Exception

        End Try
    End Sub
    ''' <summary>
    ''' The input is milliseconds since 1970-01-01, and ToLocalTime treats the unspecified-kind
    ''' start date as UTC. Example: 86400000 gives 1970-01-02 00:00:00 UTC, written in local time
    ''' with its offset, as "1970-01-02 00:00:00 +00:00" where local time is UTC.
    ''' </summary>
    Private Function fmsUnixtime(ByVal uxtm As Double) As String
        Dim sta As DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
        Dim lcDtm As DateTime
        lcDtm = sta.AddMilliseconds(uxtm).ToLocalTime()
        Dim uxtmstr As String = lcDtm.ToString("yyyy-MM-dd HH:mm:ss zzz")
        Return uxtmstr
    End Function
End Class
