Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Puts this program's localNetClient.swf onto the router in place of the router's
''' user/localNetClient.swf, on a thread of its own. processing stays True until it is done.
''' </summary>
Public Class RouterUpdate
    Public Event updateRouterStatus(ByVal info As String)

    Private adminCred As String
    Private busy As Boolean

    Public ReadOnly Property processing As Boolean
        Get
            Return busy
        End Get
    End Property

    ''' <param name="adminCred">The router's admin credentials, sent as HTTP basic authorization.</param>
    Public Sub New(ByVal adminCred As String)
        Me.adminCred = adminCred
    End Sub

    Public Sub startUpdate()
        busy = True
        Dim upd As New Thread(AddressOf doUpdate)
        upd.Start()
    End Sub

    Private Sub doUpdate()
        Dim swfPath As String = Path.Combine(My.Application.Info.DirectoryPath, "localNetClient.swf")
        Try
            Dim upload As New WebClient()
            upload.Headers(HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(adminCred))
            upload.UploadData("http://" & My.Settings.routerHost & "/user/localNetClient.swf", "PUT", File.ReadAllBytes(swfPath))
            RaiseEvent updateRouterStatus("CheckSwf-Router updated.")
        Catch ex As Exception
            RaiseEvent updateRouterStatus("CheckSwf-Router update failed. " & ex.Message)
        End Try
        busy = False
    End Sub
End Class
