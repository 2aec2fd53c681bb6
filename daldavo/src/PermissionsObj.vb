''' <summary>
''' Bundles public Boolean flags with defaults: Host, StreamMgr, ReceiveAudio, EmailInvite, Surveys,
''' DownloadFile and UploadFile start True, while video, mic, Chat, steno, raw and layout options
''' start False.
''' </summary>
Public Class PermissionsObj

    Public Host As Boolean = True
    Public StreamMgr As Boolean = True
    Public hasVideo As Boolean = False
    Public hasMic As Boolean = False
    Public ReceiveAudio As Boolean = True
    Public ReceiveVideo As Boolean = False
    Public [Chat] As Boolean = False
    Public ReceiveSteno As Boolean = False
    Public ReceiveRaw As Boolean = False
    Public VidLayout As Boolean = False
    Public VidOptions As Boolean = False
    Public EmailInvite As Boolean = True
    Public Surveys As Boolean = True
    Public DownloadFile As Boolean = True
    Public UploadFile As Boolean = True

End Class
