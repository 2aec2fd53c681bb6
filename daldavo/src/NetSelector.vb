Imports System.Net.NetworkInformation
Imports MMInetInteropDll

''' <summary>
''' Finds machines with both an active wired and an active wireless adapter, and switches the
''' preferred route between them through MMInetInternet.
''' </summary>
Public Class NetSelector

    Private metricWls, metricEth As Integer
    Private inetMetrics As New MMInetInteropDll.MMInetInternet
    Private b_UsingWireless As Boolean
    Private b_Usable As Boolean = False
    Private defMetricWls, defMetricEth As Integer

    Public ReadOnly Property canManage() As Boolean
        Get
            Return b_Usable
        End Get
    End Property

    Public ReadOnly Property usingWireless() As Boolean
        Get
            Return b_UsingWireless
        End Get
    End Property

    Public Sub New()

        b_UsingWireless = False
        checkAdapters()

    End Sub

    Public Function reCheck() As Boolean

        checkAdapters()
        Return b_Usable

    End Function

    ''' <summary>
    ''' b_Usable is only ever set to True here, so a later scan without both adapters does not clear
    ''' it.
    ''' </summary>
    Private Sub checkAdapters()

        ' Get NICs on PC
        '
        Dim adapters As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()

        ' Check connection and use right NetWorkInterface.
        '
        Dim hasEthernet As Boolean = False
        Dim hasWireless As Boolean = False

        ' Iterate through all of the network adapters on the machine
        ' and fins the active network interface.
        '
        For Each adapter As NetworkInterface In adapters

            Dim netTyp As NetworkInterfaceType = adapter.NetworkInterfaceType
            If netTyp.Equals(NetworkInterfaceType.Loopback) Then Continue For
            Dim localIpv4 As IPv4InterfaceProperties
            If adapter.Supports(NetworkInterfaceComponent.IPv4) Then
                ' Query information technically available to Vista and forward.
                localIpv4 = adapter.GetIPProperties().GetIPv4Properties()
            End If

            If adapter.OperationalStatus.Equals(OperationalStatus.Up) Then

                If netTyp.Equals(NetworkInterfaceType.Wireless80211) Then
                    hasWireless = True
                End If

                ' A name containing "ireless" counts as wireless even when it reports as Ethernet,
                ' and the ElseIf then keeps it from also counting as Ethernet.
                If adapter.Name.IndexOf("ireless") > -1 Then
                    hasWireless = True
                ElseIf netTyp.Equals(NetworkInterfaceType.Ethernet) Then
                    hasEthernet = True
                End If

            End If

        Next

        If (hasWireless And hasEthernet) Then

            b_Usable = True

            ' Need to gather the metric first.
            '
            inetMetrics.GetDefaultMetricValue(metricEth, metricWls)
            defMetricEth = metricEth
            defMetricWls = metricWls

            ' By default use the wireless interface.
            '
            selectWirelessNet(True)

        End If

    End Sub

    ''' <summary>
    ''' A return code below 1 counts as success. b_UsingWireless records the last successful choice,
    ''' so usingWireless reflects what was requested rather than live traffic.
    ''' </summary>
    Public Function selectWirelessNet(ByVal useWireless As Boolean) As Boolean

        Dim retc As Integer, bSuccess As Boolean = False

        If Not b_Usable Then Return bSuccess

        If useWireless Then
            retc = inetMetrics.SetWireLessInternet()
        Else
            retc = inetMetrics.SetEthernetInternet()
        End If

        If retc < 1 Then
            bSuccess = True
            b_UsingWireless = useWireless
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Restores the saved metrics only when wireless was the last successful choice.
    ''' </summary>
    Public Sub backToNormal()

        If Not b_UsingWireless Then Return

        inetMetrics.SetDefaultMetricValue(defMetricEth, defMetricWls)

    End Sub

End Class
