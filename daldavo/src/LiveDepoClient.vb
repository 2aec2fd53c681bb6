' Handles server callbacks for a live session, most of which do nothing or only raise LDCInfo with
' a short trace string. The real state is three tables: a user table keyed by client id, a list of
' guest labels, and a chat group table. receiveInitMeetVars and receiveUserList both rebuild the
' guest list through procUsers, then raise changeUserCount with the text "Remote User
' Connections," followed by the guest count. deleteUser removes one user and raises the count and
' disconnect events. findGroup reads group names that procUsers recorded.
Imports System.Collections.Generic

Public Class LiveDepoClient
    Public Event changeUserCount(ByVal stat As String)
    Public Event LDCInfo(ByVal message As String)
    Public Event userConnected(ByVal cid As String)
    Public Event userDisconnected(ByVal cid As String)
    Public Event receivedAllUsers(ByVal allUsers As Object)

    Private myClientID As String

    ''' <summary>
    ''' Maps client id (the entry's data field) to its label; entries are only added when the id is
    ''' new and only removed by deleteUser, so this table survives refreshes that rebuild guests.
    ''' </summary>
    Dim userList As New Hashtable
    ''' <summary>
    ''' Holds labels of users other than the local client; duplicate labels can appear, and
    ''' List.Remove drops only the first match.
    ''' </summary>
    Dim guests As New List(Of String)
    ''' <summary>
    ''' Maps group id, kept as a string, to group name; the first name seen for an id is kept and
    ''' later names for it are ignored.
    ''' </summary>
    Dim groupList As New Hashtable
    Public ReadOnly Property activeGuests() As String()
        Get
            Return guests.ToArray
        End Get
    End Property
    Public ReadOnly Property activeCount() As Integer
        Get
            Return guests.Count
        End Get
    End Property
    Public Structure UserListEntry
        Dim chatGroupID As Integer
        Dim label As String
        Dim data As String
        Dim host As Boolean
    End Structure
    Public Structure DepoUser
        Dim cid As String
        Dim name As String
    End Structure

    Public Sub onBWDone(ByVal params() As Object)
        RaiseEvent LDCInfo("-onBWDone-")
    End Sub
    Public Sub acceptUser(ByVal name As String)
        RaiseEvent LDCInfo("acceptUser(" + name + ")")
    End Sub
    Public Sub bulkSingleUpdate(ByVal updates() As Object)
        RaiseEvent LDCInfo("bulkSingleUpdates -> " & updates.Length)
    End Sub
    Public Sub bulkReplace(ByVal btime As Integer, ByVal etime As Integer, ByVal data As String)
    End Sub
    Public Sub globReplace(ByVal orig As String, ByVal repl As String)
    End Sub
    Public Sub changeDuplicateUserName(ByVal modname As String)
        RaiseEvent LDCInfo("changeDuplicateUserName -> " & modname)
    End Sub
    Public Sub clearChatHistory()
    End Sub
    Public Sub deleteUser(ByVal client As String)
        Dim statstr As String
        ' An unknown client id changes nothing and raises no events.
        If userList.ContainsKey(client) Then
            ' Guests stores labels rather than ids, so the label is fetched first to find the
            ' guest to remove.
            Dim tsn As String = userList.Item(client).ToString
            If guests.Contains(tsn) Then
                guests.Remove(tsn)
            End If
            userList.Remove(client)
            ' For example, if three guests remain after one is removed, the text is "Remote User
            ' Connections,3".
            statstr = "Remote User Connections," & guests.Count.ToString
            RaiseEvent changeUserCount(statstr)
            RaiseEvent userDisconnected(client)
        End If

    End Sub
    Public Sub enterMeetingPassword()
    End Sub
    Public Sub hostApproval(ByVal status As Boolean, ByVal message As String)
    End Sub
    Public Sub onFCPublish(ByVal status As Object)
    End Sub
    Public Sub onFCUnpublish(ByVal status As Object)
    End Sub
    Public Sub receiveCompShare(ByVal cid As String, ByVal cskey As String)
    End Sub
    Public Sub receiveInitMeetVars(ByVal ulist() As FluorineFx.ASObject, ByVal allUsers As Object, ByVal meeting As Object, ByVal mtgState As Object, ByVal mycid As String, ByVal tmpHist() As String, ByVal okVid As Boolean, ByVal okMic As Boolean, ByVal isRec As Boolean)
        Dim tstr As String
        ' Set before procUsers runs, because procUsers compares each entry against this id to
        ' leave the local client out of guests.
        Me.myClientID = mycid
        RaiseEvent receivedAllUsers(allUsers)
        ' Passes notify as False, so users already present at the first load raise no
        ' userConnected events.
        Me.procUsers(ulist, False)
        tstr = "Remote User Connections," & guests.Count.ToString
        RaiseEvent changeUserCount(tstr)
    End Sub
    Public Sub receiveMeetingInfo(ByVal meeting As Object)
        RaiseEvent LDCInfo("receiveMeetingInfo()")

    End Sub
    Public Sub receiveRawSteno(ByVal data As String)
        RaiseEvent LDCInfo("receiveRawSteno")
    End Sub
    Public Sub receiveRecordingStatus(ByVal yn As Boolean)
    End Sub
    Public Sub receiveServerMessage(ByVal msg As String, ByVal priority As Integer)
        RaiseEvent LDCInfo("receiveServerMessage: " & msg)
    End Sub
    Public Sub receiveUpdateMeetingState(ByVal mtgState As Object)
        RaiseEvent LDCInfo("receiveUpdateMeetingState")
    End Sub
    Public Sub receiveUpdateUser(ByRef props As Object)
        RaiseEvent LDCInfo("receiveUpdateUser")
    End Sub
    Public Sub receiveUserList(ByVal ulist() As FluorineFx.ASObject)

        Dim tstr As String
        ' With notify True, only ids not yet in userList raise userConnected; ids missing from the
        ' new list stay in userList.
        Me.procUsers(ulist, True)
        tstr = "Remote User Connections," & guests.Count.ToString
        RaiseEvent changeUserCount(tstr)
    End Sub
    Public Sub setKickBool(Optional ByVal message As String = "")
        RaiseEvent LDCInfo("setKickBool. " & message)
    End Sub
    Public Sub updateSteno(ByVal line As String)
        RaiseEvent LDCInfo("updateSteno")
    End Sub
    Public Sub updateStenoChar(ByVal data As String)
        RaiseEvent LDCInfo("updateStenoChar")
    End Sub
    Public Sub clearAllSteno()
        RaiseEvent LDCInfo("clearAllSteno")
    End Sub
    Public Sub singleUpdate(ByVal update As Object)
        RaiseEvent LDCInfo("singleUpdate")
    End Sub
    Public Sub updateMessages(ByVal message As String, ByVal recipients() As String)
        RaiseEvent LDCInfo("updateMessages - " & message)
    End Sub
    Public Sub addLine(ByVal data As Object)
    End Sub

    Public Sub rmvLine(ByVal data As Object)
    End Sub
    Public Sub waitForHost()
        RaiseEvent LDCInfo("waitforhost")
    End Sub
    Private Sub procUsers(ByVal userObj() As FluorineFx.ASObject, ByVal notify As Boolean)

        Dim ulent As UserListEntry
        Dim ctr As Integer = 0
        Dim scg As String
        Dim scn As String


        ' Cleared first so the guest count reflects only the latest list, while userList and
        ' groupList keep earlier entries.
        guests.Clear()
        While ctr < userObj.Length
            scg = userObj(ctr).Item("chatGroupID").ToString
            scn = userObj(ctr).Item("chatGroupName").ToString
            If Not groupList.ContainsKey(scg) Then
                groupList.Add(scg, scn)
            End If
            ' Convert.ToInt32 throws if the group id text is not an integer; "12" becomes 12.
            ulent.chatGroupID = Convert.ToInt32(scg)
            ulent.label = userObj(ctr).Item("label").ToString
            ulent.data = userObj(ctr).Item("data").ToString
            ' The local client is tested by its data value and is never counted as a guest.
            If Not ulent.data = Me.myClientID Then
                guests.Add(ulent.label)
            End If
            If Not Me.userList.ContainsKey(ulent.data) Then
                Me.userList.Add(ulent.data, ulent.label)
                If notify = True Then
                    RaiseEvent userConnected(ulent.data)
                End If
            End If
            ctr += 1
        End While
    End Sub
    Public Sub playFMGStream(ByVal stream As String)
    End Sub

    Public Function findGroup(dcgid As Integer) As String
        ' groupList keys were stored as strings by procUsers, so the integer is converted to match
        ' them; 5 looks up "5", and an unknown id returns an empty string.
        Dim chgid As String = dcgid.ToString
        Dim retname As String = ""
        If groupList.ContainsKey(chgid) Then
            retname = groupList.Item(chgid).ToString
        End If
        Return retname
    End Function

End Class
