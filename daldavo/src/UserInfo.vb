''' <summary>
''' Who this program is in a remote meeting; RemoteFMS sends it with the connect request.
''' </summary>
Public Class UserInfo
    Public UserName As String
    Public Permissions As PermissionsObj
    Public dsKey As String
    Public phpsession As String
    Public MeetID As String
    Public edge As String

    Public Sub New(ByVal name As String)
        UserName = name
    End Sub
End Class
