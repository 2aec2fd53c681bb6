' Manages one named port bundle through the local service calls and shows every bundle's ports in
' a tree. On load the form starts the service if it is stopped, reads the real ports and connects.
' Then loadNext either shows the existing bundle or proposes three free default ports. BuildTree
' fills the shared lists rsvdPorts, bundleIn and bundleOut, so it has to run before renderCurrent
' or renderDefaults reads them. On commit, buildBundle turns the combo selection and bundleOut
' into portSettings entries, and commitBundle replaces the bundle with them and rebuilds the tree.
Option Compare Text
Imports System
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.ServiceProcess

Partial Public Class MainForm
	''' <summary>
	''' True once BuildTree has found myBundleName among the service's bundles; commitBundle reads
	''' it to decide whether the old bundle must be deleted first.
	''' </summary>
	Private hasBundle As Boolean = False
	''' <summary>
	''' Set only at the end of loadNext, so bundleChanged ignores selection changes made while the
	''' form is still filling its controls.
	''' </summary>
	Private initComplete As Boolean = False
	
	''' <summary>
	''' The Integer values are cast straight from the value that BundleGetPortType returns, and
	''' BuildSubTree matches only these three.
	''' </summary>
	Enum portType
		portReal = 1
		portVirtual = 2
		portShared = 4
	End Enum
	
	Enum portSide
		portInput = 0
		portOutput = 1
	End Enum
	
	Private Structure portSettings
		Public name As String
		Public pSide as portSide
		Public pType as portType
		Public isMain As Boolean
	End Structure
	''' <summary>
	''' Holds COM1 through COM256: the loop index 0..255 becomes the port number i+1.
	''' </summary>
	Private allPortNames As List(Of String)
	Private realPorts As List(Of String)
	''' <summary>
	''' Names of ports used by bundles shown in the tree; renderDefaults and availablePortList skip
	''' these names.
	''' </summary>
	Private rsvdPorts as List(Of String)
	Private myBundleName As String = "QuariRia COM Ports"
	Private usrEdits As Integer
	Private bundleIn As String
	''' <summary>
	''' Output port names, filled by BuildSubTree from the stored bundle and read by buildBundle
	''' when committing.
	''' </summary>
	Private bundleOut As List(Of String)
	Private myPortBdl As List(Of portSettings)
	
	
	Public Sub New()
		Me.InitializeComponent()
		realPorts = New List(Of String)
		rsvdPorts = New List(Of String)
		bundleIn = ""
		bundleOut = New List(Of String)
		Dim i As Integer
		allPortNames = New List(Of String)
		myPortBdl = New List(Of portSettings)
		For i = 0 to 255
			allPortNames.Add("COM" & (i+1).ToString())
		Next
	End Sub
	
	Public Sub MainFormLoad(sender As Object, e As EventArgs) 
		showError("Getting system info...")
		Dim bException As Boolean = False
		' A failure to start the service, or a timeout after 30 seconds, is caught here and routes
		' loading through runDriverInit instead.
		try
			Using startService as New System.ServiceProcess.ServiceController ("splitter_share_service")
				if startService.Status = ServiceProcess.ServiceControllerStatus.Stopped then
					startService.start()
					startService.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
				end if
			End Using
		catch ex as System.Exception
			bException = True
		end try
		loadRealPorts
		
		' And does not short-circuit in VB, so ConnectToLocalService is called in both cases; the
		' error is only reported when no exception occurred, since runDriverInit retries the
		' connection.
		if not ConnectToLocalService and not bException then
			showError("ConnectToLocalService() failed")
		end if
		If bException Then
			' When starting the service threw, or it did not reach the running state, loading
			' continues after DriverInit through this thread instead of calling loadNext directly.
			dim driverThread as New  System.Threading.Thread(Addressof runDriverInit)
			driverThread.start()
		Else	
			loadNext
		end if
	End Sub
	''' <summary>
	''' If our bundle exists, its ports are shown and the commit button stays as it was; otherwise
	''' free defaults are proposed and commit is enabled so they can be saved.
	''' </summary>
	Private sub loadNext()
		hasBundle = BuildTree()
		if hasBundle then
		 	renderCurrent
		 	btn_reset.enabled = true
		Else
		 	renderDefaults
		 	btn_commit.enabled = true
		end if
		initComplete = true
	End Sub
	Private Sub runDriverInit()

		' Me.Invoke blocks until showDialog returns, so the second connection attempt runs only
		' after the dialog has been closed.
		System.Threading.Thread.Sleep(500)
		Dim di As New DriverInit
		' The dialog and the window's controls belong to the form's thread.
		Me.Invoke(Sub() di.showDialog())
		System.Threading.Thread.Sleep(500)
		if ConnectToLocalService() then
			Me.Invoke(Sub() showError("Service connected."))
		end if
		Me.Invoke(New MethodInvoker(AddressOf loadNext))
	End Sub	
	''' <summary>
	''' Returns True only when at least one output port exists: after the loop i equals
	''' bundleOut.Count, so with an empty list it stays 0.
	''' </summary>
	Private Function buildBundle() As Boolean
		Dim i As Integer
		myPortBdl.Clear
		' Throws if the combo has no selection; renderDefaults and renderCurrent set one when the
		' port name is in the list.
		bundleIn = cbo_input.SelectedItem.ToString()
		addPortSetting(bundleIn, portSide.portInput)
		For i = 0 To bundleOut.Count - 1
			addPortSetting(bundleOut(i), portSide.portOutput )
		Next
		If i > 0 Then
			Return True
		End If
		Return False
	End Function
	Private Sub commitBundle()
		Dim cBundleName As Object
		Dim cPortName As Object
		Dim cPortType As portType
		Dim cPortSide As portSide 
		Dim i As Integer
		Dim keepGoing As Boolean = True
		Dim portBdl As portSettings()
		cBundleName = myBundleName
		portBdl = myPortBdl.ToArray()
		' The old bundle is deleted before the new one is added under the same name; if the delete
		' fails, AddBundle is still attempted.
		if hasBundle then 
			Dim oldBundleName As Object = myBundleName
			if DeleteBundle(oldBundleName) then
				hasBundle = False
			end if
		End IF
		If AddBundle(cBundleName) Then 
			showError("New bundle '" & myBundleName & "' was added")
			For i = LBound(portBdl) To UBound(portBdl)
				cBundleName = myBundleName
				cPortName = portBdl(i).name
				cPortSide = portBdl(i).pSide
				cPortType = portBdl(i).pType
				' On the first failed port the partly built bundle is deleted and the loop stops.
				' keepGoing then prevents the tree rebuild, so hasBundle stays False if the
				' earlier delete succeeded.
				If Not BundleAddPort(cBundleName, cPortSide, cPortName, cPortType) Then 
					showError("BundleAddPort() failed")
					DeleteBundle(cBundleName)
					showError("Bundle '" & myBundleName & "' was removed")
					keepGoing = False
					Exit For
				End If
				showError("port '" & portBdl(i).name & "' was added to '" & myBundleName & "'")

				' isMain comes from addPortSetting, which sets it to False for every entry.
				If portBdl(i).isMain = True Then
					cBundleName = myBundleName
					cPortName = portBdl(i).name
					cPortSide = portBdl(i).pSide
					If Not BundleSetMainPortForSide(cBundleName, cPortSide, cPortName) Then
						showError("BundleSetMainPortForSide")
					End If
				End If
			Next
			If keepGoing Then
			
				btn_commit.enabled = false
				' Rebuilding re-reads the bundle from the service, so the tree, bundleIn and
				' bundleOut match what was actually stored.
				hasBundle = BuildTree()
				btn_reset.enabled = hasBundle
			end if
		Else
			showError("AddBundle")
		End If
	End Sub

	''' <summary>
	''' Picks the first three port names from COM20 upward that are not in rsvdPorts. For example,
	''' if COM21 is reserved, the result is COM20 (input) and COM22 and COM23 (outputs). The loop
	''' has no upper bound, so it simply keeps counting past reserved names.
	''' </summary>
	Private Sub renderDefaults()
		Dim nPort As Integer = 20
		Dim sPort As String
		sPort = "COM" & nPort.ToString()
		Dim newPorts(2) As String
		Dim cnt As Integer = 0
		while cnt < 3
			If rsvdPorts.IndexOf(sPort) < 0 Then
				newPorts(cnt) = sPort
				cnt += 1
			end if
			nPort += 1
			sPort = "COM" & nPort.ToString()
		end while
		Dim newAppList() As String
		newAppList = availablePortList()
		cbo_input.Items.Clear
		cbo_input.Items.AddRange(newAppList)
		bundleIn = newPorts(0)
		' newPorts(0) is not reserved, so availablePortList always contains it and IndexOf finds a
		' valid index.
		cbo_input.SelectedIndex = cbo_input.Items.IndexOf(newPorts(0))
		bundleOut.Clear
		bundleOut.Add(newPorts(1))
		bundleOut.Add(newPorts(2))
		btn_commit.enabled = true
	End Sub
	
	''' <summary>
	''' Offers all 256 names, including reserved ones, because the ports of our own bundle are
	''' themselves in rsvdPorts. The selection is set only when bundleIn matches a name exactly,
	''' since Array.IndexOf compares case-sensitively.
	''' </summary>
	Private Sub renderCurrent()		
		Dim tmpList(255) As String
		Dim i As Integer = 0
		Dim sPort As String
		while i < 256
			sPort = "COM" & ( i + 1 ).ToString()
			tmpList(i) = sPort
			i += 1
		End While	
		cbo_input.Items.Clear
		cbo_input.Items.AddRange(tmpList)
		i = Array.IndexOf(tmpList, bundleIn)
		if i > -1  then
			cbo_input.SelectedIndex = i
		End If
	End Sub
	
	''' <summary>
	''' A port counts as real only if its name is in the list from loadRealPorts; any other name is
	''' registered as virtual.
	''' </summary>
	Private Sub addPortSetting(portname As String, psd As portSide )
		Dim tmpPortSetting As New portSettings()
		tmpPortSetting.name = portname
		tmpPortSetting.pSide = psd		
		if realPorts.Contains(portname) then
			tmpPortSetting.pType = portType.portReal
		Else
			tmpPortSetting.pType = portType.portVirtual
		End if
		tmpPortSetting.isMain = False		
		myPortBdl.add(tmpPortSetting)		
	End Sub
	
	Public Sub ShowError(err As String)
		' Both checks are needed because a text ending in vbCrLf does not end in vbCr. A text
		' ending only in a line feed still gets vbCrLf appended.
		If err.endsWith(vbCrLf) Or err.endsWith(vbCr) Then 
			txtbox_error.AppendText(err)
		Else
			txtbox_error.AppendText(err & vbCrLf)
		End if
	End Sub
	
	''' <summary>
	''' Returns True only when myBundleName is among the bundles and the names come back as an
	''' array. Array.IndexOf is case-sensitive even under Option Compare Text. Other bundles get no
	''' tree nodes; their ports only go into rsvdPorts.
	''' </summary>
	Private Function BuildTree() As Boolean
		Dim bundleNames As Object
		treeView1.Nodes.Clear()
		bundleOut.Clear()
		bundleNames = 0
		If GetBundlesNames(bundleNames) Then
			If IsArray(bundleNames) Then
				dim myPosition As Integer 
				dim sBundles() as String
				sBundles = CType(bundleNames, String())
				Dim i as Integer = 0
				myPosition = Array.IndexOf(sBundles, myBundleName)
				For i = LBound(sBundles) To UBound(sBundles) 
					If i = myPosition Then
						renderBundle(sBundles(i))
					Else
						dim keyBase As String = sBundles(i)
						dim keyIn As String = keyBase & "\" & "IN"
						dim keyOut As String = keyBase & "\" & "OUT"
						BuildReservedList(keyBase, portSide.portInput, keyIn)
						BuildReservedList(keyBase, portSide.portOutput, keyOut)
					End If
				Next i				
				ShowError("Initialization complete.")
				if myPosition < 0 then
					return false
				end if
			Else
				showError("Port bundle not configured.")
				return false
			End If
		Else
			ShowError("GetBundlesNames() - failed")
			return false
		End If
		treeView1.ExpandAll()
		return true
	End Function
	
	Private Function renderBundle(bdlName As String) As Boolean
		dim textLabel As String

		' Node keys form paths such as "name\IN" and "name\IN\COM3", built the same way in
		' BuildSubTree.
		dim bundleNode As TreeNode = treeView1.Nodes.Add(bdlName, bdlName, "bundle.bmp", "bundle.bmp")
		textLabel = "IN"
		dim nodeIn As String = bdlName & "\" & "IN"		
		dim newTreeNode As TreeNode = bundleNode.Nodes.Add(nodeIn, textLabel, "in.bmp", "in.bmp")
		if  BuildSubTree(bdlName,portSide.portInput, nodeIn, newTreeNode) = False then
			return false
		end if

		textLabel = "OUT"
		dim nodeOut As String = bdlName & "\" & "OUT"		
		dim newTreeNodeOut As TreeNode = bundleNode.Nodes.Add(nodeOut, textLabel, "out.bmp", "out.bmp")		
		if  BuildSubTree(bdlName,portSide.portOutput, nodeOut, newTreeNodeOut) = False then
			return false
		end if
		return True
	End Function
	
	''' <summary>
	''' Also appends each port to rsvdPorts and bundleOut. BuildTree clears bundleOut first; rsvdPorts
	''' is not cleared, so every call adds the ports to it again.
	''' </summary>
	Private Function BuildSubTree(sBundle As String, side As portSide, sKey As String, node As TreeNode ) As Boolean
		Dim fRet As Object 
		Dim fRet2 As Object
		Dim fRetNames As Object
		Dim i As Integer
		Dim isMainPort As Boolean 
		Dim tmpObj As Object
		Dim bundleObj As Object
		Dim portObj As Object
		Dim tmpStr() As String
		Dim fullNodeKey As String
		Dim pTypeOfPort As portType
		Dim checkString As String
		fRet = 0
		fRet2 = sBundle
		' If this call fails, fRet stays 0, so CStr(fRet) is "0" and no port is marked as main.
		If BundleGetMainPortForSide( fRet2, side, fRet ) Then
		Else
			ShowError("BundleGetMainPortForSide")
		End If
		fRetNames = 0
		fRet2 = sBundle
		If GetPortsNamesByBundleAndSide(fRet2, side, fRetNames ) Then
			If IsArray(fRetNames) Then
				tmpStr = CType(fRetNames, String())
				For i = LBound(tmpStr) To UBound(tmpStr) 
					checkString = tmpStr(i)
					fullNodeKey = sKey & "\" & checkString
					' StrComp with CompareMethod.Text makes the match case-insensitive, for
					' example "com5" against "COM5".
					If  StrComp(CStr(fRet), tmpStr(i), CompareMethod.Text) = 0 Then 
						isMainPort = True
					Else
						isMainPort = False
					End If
					tmpObj = 0
					bundleObj = sBundle
					portObj = tmpStr(i)
					' The image name combines type, main flag and state: for example, a shared
					' main port whose state call fails gets "SharedMainFailed.bmp". A type other
					' than the three enum values adds no node, but the port is still recorded
					' below.
					If BundleGetPortType(bundleObj, side, portObj, tmpObj) Then
						pTypeOfPort = CType(tmpObj, portType)
						Select Case pTypeOfPort
							Case portType.portReal	
								If isMainPort Then
										 If BundleGetPortState(bundleObj, side, portObj) Then
											node.Nodes.Add(fullNodeKey, checkString, "RealMain.bmp", "RealMain.bmp")
										Else
											node.Nodes.Add(fullNodeKey, checkString, "RealMainFailed.bmp", "RealMainFailed.bmp")
										End If
								Else

									 If BundleGetPortState(bundleObj, side, portObj) Then
										node.Nodes.Add(fullNodeKey, checkString, "Real.bmp", "Real.bmp")
									Else
										node.Nodes.Add(fullNodeKey, checkString, "RealFailed.bmp", "RealFailed.bmp")
									End If

								End If
							Case portType.portVirtual
								If isMainPort Then
									 If BundleGetPortState(bundleObj, side, portObj) Then
										node.Nodes.Add(fullNodeKey, checkString, "VirtualMain.bmp", "VirtualMain.bmp")
									Else
										node.Nodes.Add(fullNodeKey, checkString, "VirtualMainFailed.bmp", "VirtualMainFailed.bmp")
									End If
								Else
									 If BundleGetPortState(bundleObj, side, portObj) Then
										node.Nodes.Add(fullNodeKey, checkString, "Virtual.bmp", "Virtual.bmp")
									Else
										node.Nodes.Add(fullNodeKey, checkString, "VirtualFailed.bmp", "VirtualFailed.bmp")
									End If
								End If
							Case portType.portShared
								If isMainPort Then
									 If BundleGetPortState(bundleObj, side, portObj) Then
										node.Nodes.Add(fullNodeKey, checkString, "SharedMain.bmp", "SharedMain.bmp")
									Else
										node.Nodes.Add(fullNodeKey, checkString, "SharedMainFailed.bmp", "SharedMainFailed.bmp")
									End If
								Else
									 If BundleGetPortState(bundleObj, side, portObj) Then
										node.Nodes.Add(fullNodeKey, checkString, "Shared.bmp", "Shared.bmp")
									Else
										node.Nodes.Add(fullNodeKey, checkString, "SharedFailed.bmp", "SharedFailed.bmp")
									End If
								End If
						End Select
					Else
						showError("BundleGetPortType")
						return false
					End If					
					if side = portSide.portInput then
						' On the input side each port overwrites bundleIn, so the last name
						' returned is kept.
						bundleIn = tmpStr(i)
					Else
						bundleOut.add(tmpStr(i))
					End if
					rsvdPorts.Add(tmpStr(i))
				Next	
			End If
		Else
			ShowError("GetPortsNamesByBundleAndSide")
			return False
		End If	
		Return True
	End Function
	
	Private Function BuildReservedList(sBundle As String, side As portSide, sKey As String) As Boolean
		Dim fRet As Object 
		Dim fRet2 As Object
		Dim i As Integer
		Dim tmpStr() As String
		fRet = 0
		fRet2 = sBundle
		If BundleGetMainPortForSide( fRet2, side, fRet ) Then
		Else
			ShowError("BundleGetMainPortForSide")
		End If
		fRet = 0
		fRet2 = sBundle
		If GetPortsNamesByBundleAndSide(fRet2, side, fRet ) Then
			' IsArray guards against a successful call that returns no array, for example for a
			' side with no ports.
			If IsArray(fRet) Then
				tmpStr = CType(fRet, String())
				For i = LBound(tmpStr) To UBound(tmpStr) 
					If rsvdPorts.IndexOf(tmpStr(i)) < 0 Then
						rsvdPorts.Add(tmpStr(i))
					End If
				Next
			End If
		Else
			ShowError("GetPortsNamesByBundleAndSide")
			return False
		End If
		return true
	End Function
	
	''' <summary>
	''' Returns the number of real ports. If the call fails, the list stays empty and addPortSetting
	''' treats every port as virtual.
	''' </summary>
	Public Function loadRealPorts() As Integer
		Dim ports As Object
		Dim arrReturn As String()
		realPorts.Clear()
		ports = 0
		if GetRealPortsList(ports) then
			if IsArray(ports) then
				arrReturn = CType(ports, String())
				realPorts.AddRange(arrReturn)
			end if
		end if
		return realPorts.Count
	End Function

	''' <summary>
	''' The List.IndexOf check is case-sensitive, so a reserved name in a different case would still
	''' be offered.
	''' </summary>
	Private Function availablePortList() As String()
		Dim i As Integer = 1
		Dim tmpStr As String = ""
		Dim availablePorts As New List(Of String)
		while i <= 256
			tmpstr = "COM" & i.ToString()
			If rsvdPorts.IndexOf(tmpStr) < 0 Then
				availablePorts.Add(tmpStr) 
			End if
			i += 1
		End while		
		Return availablePorts.ToArray()
	End Function
	
	Public Sub bundleChanged(sender As Object, e As EventArgs)
		If btn_commit.enabled = False And initComplete Then
			btn_commit.enabled = true
		End If
	End Sub
	
	Public Sub Btn_cancelClick(sender As Object, e As EventArgs)
		Me.close()
	End Sub
	
	Public Sub Btn_commitClick(sender As Object, e As EventArgs)
		If buildBundle() Then
			commitBundle()
		Else
			showError("Couldn't build bundle.")
		End If
	End Sub
	
	Public Sub Btn_resetClick(sender As Object, e As EventArgs)
		
		Dim sPrompt As String
		Dim sReply As MsgBoxResult
		Dim cBundleName As Object
		sPrompt = "This will destroy the current configuration. Are you sure?"

        sReply = MsgBox(sPrompt, MsgBoxStyle.YesNo, "Configurator")

        If sReply.Equals(MsgBoxResult.Yes) Then

			cBundleName = myBundleName
			if DeleteBundle(cBundleName) then
				showError("Bundle deleted.")
		        ' rsvdPorts is emptied so that BuildTree refills it only from the bundles still
		        ' present, and renderDefaults can then reuse ports the deleted bundle held.
		        rsvdPorts.Clear()
		        hasBundle = BuildTree()
				renderDefaults
				btn_commit.enabled = true
				btn_reset.enabled = false
			end if
        End If		
	End Sub
End Class
