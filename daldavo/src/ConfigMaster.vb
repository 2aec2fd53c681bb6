Imports System.Configuration
Imports System.ComponentModel

Public Class ConfigMaster
    'holds the configuration values on the client side
    Private Shared _myInstance As ConfigMaster

    'if set to one, we get connected automatically when the application is run
    Private _autoconnect As Integer = 0 'do not automatically try to connect when the app is run

    ' autoconnect Setting (As Integer) - 0 to not automatically try to connect on launch, 1 to do so
    ' com port to be used for modem. Defaults to Virtual
    Private _comport As String = "Virtual"  'the default com port to be used when connecting to the dialer

    'this should be Caseview or Fast or LR, but right now, just Caseview. default to that value
    Private _vportPref As Integer = 21
    Private _protocol As String = "Caseview" 'default to using vport 21 for this

    'if one, will log all the data sent or received by the server.
    Private _logsession As Integer = 0
    Private _license As String = ""
    Private _notifydcon As Integer = 0
    Private _notifytime As Integer = 5  'default to 5

    Public Property autoconnect As Integer
        Get
            Return _autoconnect
        End Get
        Set(value As Integer)
            _autoconnect = value
        End Set
    End Property
    Public Property comport As String
        Get
            Return _comport
        End Get
        Set(value As String)
            _comport = value
        End Set
    End Property
    Public Property vportPref As Integer
        Get
            Return _vportPref
        End Get
        Set(value As Integer)
            _vportPref = value
        End Set
    End Property
    Public Property protocol As String
        Get
            Return _protocol
        End Get
        Set(value As String)
            _protocol = value
        End Set
    End Property
    Public Property logsession As Integer
        Get
            Return _logsession
        End Get
        Set(value As Integer)
            _logsession = value
        End Set
    End Property

    Public Property license As String
        Get
            Return _license
        End Get
        Set(value As String)
            _license = value
        End Set
    End Property

    Public Property notifydcon As Integer
        Get
            Return _notifydcon
        End Get
        Set(value As Integer)
            _notifydcon = value
        End Set
    End Property
    Public Property notifytime As Integer
        Get
            Return _notifytime
        End Get
        Set(value As Integer)
            _notifytime = value
        End Set
    End Property

    Protected Sub New()
        'not allowed to create a new object
        Dim indx As Integer
        Dim keys() As String = {"autoconnect", "comport", "vportPref", "protocol", "logsession", "notifydcon", "notifytime", "license"}
        Dim vals() As String = {"0", "Virtual", "21", "Caseview", "0", "1", "5", ""}
        Dim ncf() As Integer = {1, 0, 1, 0, 1, 1, 1, 0}

        'make sure our settings are there. If not, we need to add them with default settings
        For indx = 0 To keys.Length - 1
            If ConfigurationManager.AppSettings(keys(indx)) Is Nothing Then
                'add the setting
                addSetting(keys(indx), vals(indx))
            End If
        Next
        ' A key that could not be added keeps the default above.
        _autoconnect = Convert.ToInt32(If(ConfigurationManager.AppSettings.Item("autoconnect"), _autoconnect))
        _comport = If(ConfigurationManager.AppSettings.Item("comport"), _comport)
        _vportPref = Convert.ToInt32(If(ConfigurationManager.AppSettings.Item("vportPref"), _vportPref))
        _protocol = If(ConfigurationManager.AppSettings.Item("protocol"), _protocol)
        _logsession = Convert.ToInt32(If(ConfigurationManager.AppSettings.Item("logsession"), _logsession))
        _notifydcon = Convert.ToInt32(If(ConfigurationManager.AppSettings.Item("notifydcon"), _notifydcon))
        _notifytime = Convert.ToInt32(If(ConfigurationManager.AppSettings.Item("notifytime"), _notifytime))
        _license = ConfigurationManager.AppSettings.Item("license")
    End Sub

    ''' <summary>
    ''' Retrieves the only instance of ConfigMaster globally
    ''' </summary>
    Public Shared Function GetConfig() As ConfigMaster
        If _myInstance Is Nothing Then
            _myInstance = New ConfigMaster()
        End If
        Return _myInstance
    End Function

    ''' <summary>
    ''' Saves the running config by writing all running values to the config file
    ''' </summary>
    Public Sub commit()
        ' Open App.Config of executable
        Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Dim settings = config.AppSettings.Settings
        ' Update app.config settings
        settings.Item("autoconnect").Value = _autoconnect.ToString()
        settings.Item("comport").Value = _comport
        settings.Item("vportPref").Value = _vportPref.ToString
        settings.Item("protocol").Value = _protocol
        settings.Item("logsession").Value = _logsession.ToString
        settings.Item("notifydcon").Value = _notifydcon.ToString
        settings.Item("notifytime").Value = _notifytime.ToString
        settings.Item("license").Value = _license
        ' Save changes
        Try
            config.Save()
        Catch ex As Exception
            'could not save the config file
        End Try

    End Sub

    ''' <summary>
    ''' Adds a new configuration key/value pair to the config file
    ''' </summary>
    ''' <param name="k">The key, i.e. autoconnect</param>
    ''' <param name="v">The value, i.e. "0"</param>
    ''' <remarks>Does NOT update currently running version of the config!</remarks>
    Private Sub addSetting(ByVal k As String, ByVal v As String)
        Try
            ' Open App.Config of executable
            Dim config As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
            Dim settings = config.AppSettings.Settings
            ' Add an Application Setting.
            settings.Add(k, v)
            ' Save the changes in App.config file.
            config.Save(ConfigurationSaveMode.Modified)
            ' Force a reload of a changed section.
            ConfigurationManager.RefreshSection(config.AppSettings.SectionInformation.Name)
        Catch ex As Exception
            'hmm. couldn't do it. Oh well.
        End Try
    End Sub
End Class
