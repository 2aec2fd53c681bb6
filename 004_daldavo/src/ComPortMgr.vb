Imports System.IO.Ports
Imports System.IO
Imports System.Runtime.InteropServices

Public Class ComPortMgr
    Private myComPort As String
	Private defComPort As String
    Private myBaudRate As Integer
	Private comm As SerialPort
	Private vportPref As Integer
	Private bActivation As Boolean = False
	Private doLog As Integer
	Private inputLog As FileStream
	Private statusMsg As String

	Public Event portStatusEvent(ByVal info As String)
	Public Event portMethodResult(ByVal res As String)
	Public Event portDataEvent(ByVal data() As Byte)

	Public Enum portSide
		portInput = 0
		portOutput = 1
	End Enum
	Public Enum portType
		portReal = 1
		portVirtual = 2
		portShared = 4
	End Enum

	Public Property prefPort As Integer
		Get
			Return vportPref
		End Get
		Set(value As Integer)
			vportPref = value
		End Set
	End Property
	Public Property ready As Boolean
		Get
			Return bActivation
		End Get
		Set(value As Boolean)
			bActivation = value
		End Set
	End Property

	Public Sub New()
        Me.comm = New SerialPort()
        AddHandler comm.DataReceived, AddressOf gotData
		doLog = 0
		vportPref = 21
		defComPort = ""
	End Sub
	Public Function getPortList(ByVal ps_portType As portSide) As String
		Dim sBuilder As New System.Text.StringBuilder()
		Dim zbundleName, side, zportNames As Object
		Dim pltArr(), bndltArr() As String
		Dim bPortFound, bBndlFound As Integer
		Dim s_result As String

        s_result = ""
		If bActivation = False Then
			s_result = "Error. COM port services not installed."
			Return s_result
		End If

		zbundleName = 0
		side = 0
		zportNames = 0
		bndltArr = Nothing

		If GetBundlesNames(zbundleName) Then
			If IsArray(zbundleName) Then
				bndltArr = zbundleName
                bBndlFound = Array.IndexOf(bndltArr, "LiveCloud COM Ports")
				If bBndlFound > -1 Then
					Dim fndBundle As String = Convert.ToString(bndltArr(bBndlFound))

					If GetPortsNamesByBundleAndSide(CObj(fndBundle), ps_portType, zportNames) Then
						If IsArray(zportNames) Then
							pltArr = zportNames
							For bPortFound = 0 To pltArr.Length - 1
								If defComPort.Length < 1 Then
									defComPort = pltArr(bPortFound)
								End If

								If sBuilder.Length > 1 Then
									sBuilder.Append(",")
								End If

								sBuilder.Append(pltArr(bPortFound))
							Next
						End If
					Else
						s_result = "Error. Failed to fetch port names."
					End If
				Else
					s_result = "Error. Unable to find COM port configuration."
				End If
			End If
		Else
			s_result = "Error. Unable to check port bundles."
		End If

		If s_result.Length < 1 Then
			s_result = sBuilder.ToString
		End If

		Return s_result
	End Function

	Public Function activePort() As String
		Dim s_result As String

		s_result = "-none-"

		Try
            If comm.IsOpen Then
                s_result = comm.PortName
            End If
		Catch ex As Exception

		End Try

		Return s_result
	End Function

	Public Sub startComPort(ByVal prefPort As String)
		Dim xerr As String
		Dim OK_MSG As String
		Dim s_port As String

		myComPort = prefPort.Replace(" ", "")
		If myComPort.ToLower = "virtual" And defComPort.Length > 0 Then
			myComPort = defComPort
		End If

		s_port = myComPort
		If bActivation = False Then
            statusMsg = "StartPort-Failed. No COM port available.#"
			RaiseEvent portStatusEvent(statusMsg)
			Exit Sub
		End If

		myBaudRate = 38400
		Try
            comm.BaudRate = myBaudRate
            comm.Encoding = System.Text.Encoding.UTF8
            comm.PortName = s_port
            comm.ReadTimeout = 60000
            comm.Open()
		Catch ex As Exception
			xerr = "StartPort-Failed to open " + s_port + ". Please make sure the port exists and is accessible.#"
			RaiseEvent portMethodResult(xerr)
			Exit Sub
		End Try

        If comm.IsOpen Then
			Program.rptCurrentCom()
			OK_MSG = "StartPort-Success. Bound to " + s_port + "#"
			RaiseEvent portMethodResult(OK_MSG)
		End If
	End Sub
	Public Sub stopComPort()
		Dim sd_ok As Boolean = True

        comm.Close()
		RaiseEvent portMethodResult("PortClosed#")
	End Sub

	Public Sub gotData(ByVal sender As Object, ByVal args As SerialDataReceivedEventArgs)
        Dim sp_source = CType(sender, SerialPort)
		Dim l_numBytes As Integer
		Dim l_bytesRead As Integer
		Dim byteArr() As Byte
		Dim l_cycle, l_chunk, l_length As Integer

		l_bytesRead = sp_source.BytesToRead
		l_numBytes = (l_bytesRead - 1)
		l_cycle = 0
		l_length = l_bytesRead
		ReDim byteArr(l_numBytes)

		Try
			Do
				l_chunk = sp_source.Read(byteArr, l_cycle, l_length)
				l_length -= l_chunk
				l_cycle += l_chunk
			Loop While l_length > 0 AndAlso l_chunk > 0
		Catch ex As Exception
			' Only what was read goes on.
			ReDim Preserve byteArr(l_cycle - 1)
		End Try

		If doLog > 0 Then
			Try
				inputLog.Write(byteArr, 0, byteArr.Length)
			Catch ex As Exception

			End Try
		End If
		RaiseEvent portDataEvent(byteArr)
		Array.Clear(byteArr, 0, byteArr.Length)
	End Sub


	Private Sub initStreamLog()
        Dim writeTime As DateTime = DateTime.Now
        Dim appPath As DirectoryInfo
		Dim logFiles As FileInfo()
		Dim fInfoObj As FileInfo
		Dim logName As String

		appPath = New DirectoryInfo(System.AppDomain.CurrentDomain.BaseDirectory)
		logFiles = appPath.GetFiles("stream.*.log")

		If logFiles.Length >= doLog Then
			Array.Sort(logFiles, AddressOf compareFileDate)
			Dim logStack = New System.Collections.Generic.List(Of FileInfo)
			Dim b_cont As Boolean = True

			logStack.AddRange(logFiles)

			While logStack.Count >= doLog And b_cont
				fInfoObj = logStack(0)

				Try
					fInfoObj.Delete()
					logStack.RemoveAt(0)
				Catch ex As Exception
					b_cont = False
				End Try
			End While
		End If

		logName = "stream." + writeTime.ToString("MMddHHmmss") & ".log"
		inputLog = New FileStream(logName, FileMode.Create, FileAccess.Write)
	End Sub
	Private Function compareFileDate(f1 As FileInfo, f2 As FileInfo) As Integer
        Dim returnVal As Integer = 0

        returnVal = f1.LastWriteTime.CompareTo(f2.LastWriteTime)
		Return returnVal
	End Function
End Class
