Imports System.IO.Ports
Imports System.IO
Imports System.Runtime.InteropServices

Public Class ComPortMgr
    ''' <summary>
    ''' Port name asked for by startComPort, with spaces removed. The word virtual is replaced by
    ''' defComPort when defComPort is known.
    ''' </summary>
    Private myComPort As String
	''' <summary>
	''' First port name listed by getPortList. It is set once and kept, so later lists do not change
	''' it.
	''' </summary>
	Private defComPort As String
    Private myBaudRate As Integer
	Private comm As SerialPort
	''' <summary>
	''' Exposed through prefPort; the constructor sets it to 21.
	''' </summary>
	Private vportPref As Integer
	''' <summary>
	''' Gate checked by getPortList and startComPort. Both refuse to work until the owner sets ready
	''' to True.
	''' </summary>
	Private bActivation As Boolean = False
	''' <summary>
	''' When above zero, gotData copies every received block into inputLog. initStreamLog also uses
	''' it as the number of stream logs to keep.
	''' </summary>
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
        ' gotData runs on the serial port's own event thread, not on the caller's thread.
        AddHandler comm.DataReceived, AddressOf gotData
		doLog = 0
		vportPref = 21
		defComPort = ""
	End Sub
	''' <summary>
	''' Returns either a comma-joined list of port names for the given side, or a message starting
	''' with "Error.", so callers must check that prefix.
	''' </summary>
	Public Function getPortList(ByVal side As portSide) As String
		Dim sBuilder As New System.Text.StringBuilder()
		Dim bundleNames, portNames As Object
		Dim portArr(), bundleArr() As String
		Dim portIdx, bundleIdx As Integer
		Dim s_result As String

        s_result = ""
		If bActivation = False Then
			s_result = "Error. COM port services not installed."
			Return s_result
		End If

		bundleNames = 0
		portNames = 0
		bundleArr = Nothing

		If GetBundlesNames(bundleNames) Then
			If IsArray(bundleNames) Then
				bundleArr = bundleNames
                ' Only the bundle with exactly this name is searched; if it is absent the result
                ' is an error message.
                bundleIdx = Array.IndexOf(bundleArr, "LiveCloud COM Ports")
				If bundleIdx > -1 Then
					Dim fndBundle As String = bundleArr(bundleIdx)

					If GetPortsNamesByBundleAndSide(CObj(fndBundle), side, portNames) Then
						If IsArray(portNames) Then
							portArr = portNames
							For portIdx = 0 To portArr.Length - 1
								' Remembers the first port returned so that startComPort can
								' resolve "virtual" to it.
								If defComPort.Length < 1 Then
									defComPort = portArr(portIdx)
								End If

								If sBuilder.Length > 1 Then
									sBuilder.Append(",")
								End If

								sBuilder.Append(portArr(portIdx))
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

		' An error message takes precedence over any names collected; with no error and no ports
		' the result is an empty string.
		If s_result.Length < 1 Then
			s_result = sBuilder.ToString
		End If

		Return s_result
	End Function

	Public Function activePort() As String
		Dim s_result As String

		s_result = "-none-"

		' Any exception while reading the port state is swallowed and reported as "-none-".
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

		' For example " Virtual " becomes "Virtual", which the case-insensitive check turns into
		' defComPort if getPortList has already set it; otherwise the literal name is tried.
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

		' Fixed settings: 38400 baud, UTF-8 text encoding and a one-minute read timeout.
		myBaudRate = 38400
		Try
            comm.BaudRate = myBaudRate
            comm.Encoding = System.Text.Encoding.UTF8
            comm.PortName = s_port
            comm.ReadTimeout = 60000
            comm.Open()
		Catch ex As Exception
			' Open failures go out through portMethodResult, not portStatusEvent; every message
			' here ends with "#".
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
        comm.Close()
		RaiseEvent portMethodResult("PortClosed#")
	End Sub

	Public Sub gotData(ByVal sender As Object, ByVal args As SerialDataReceivedEventArgs)
        Dim sp_source = CType(sender, SerialPort)
		Dim l_numBytes As Integer
		Dim l_bytesRead As Integer
		Dim byteArr() As Byte
		Dim l_cycle, l_chunk, l_length As Integer

		' The size is taken once from BytesToRead; bytes arriving during the loop wait for the
		' next DataReceived call.
		l_bytesRead = sp_source.BytesToRead
		l_numBytes = (l_bytesRead - 1)
		l_cycle = 0
		l_length = l_bytesRead
		ReDim byteArr(l_numBytes)

		Try
			' Read can return fewer bytes than asked, so the offset and remaining count advance
			' until all are in; for example, with 10 bytes waiting, reads of 6 then 4 fill the
			' array.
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
		' The array is zeroed once the handlers return, so a handler that keeps the data must copy
		' it during the event.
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

		' Oldest files are deleted first until fewer than doLog remain. With doLog 3 and five old
		' logs, two are kept and the new one makes three; a failed delete stops the pruning.
		If logFiles.Length >= doLog Then
			' compareFileDate sorts by last write time ascending, so the oldest file sits at index
			' 0.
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

		' The name is built from month, day, hour, minute and second. Two logs started in the same
		' second share a name, and FileMode.Create overwrites the earlier one.
		logName = "stream." + writeTime.ToString("MMddHHmmss") & ".log"
		inputLog = New FileStream(logName, FileMode.Create, FileAccess.Write)
	End Sub
	Private Function compareFileDate(f1 As FileInfo, f2 As FileInfo) As Integer
		Return f1.LastWriteTime.CompareTo(f2.LastWriteTime)
	End Function
End Class
