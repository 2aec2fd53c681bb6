' On form load, a background thread checks that three installer executables exist beside the
' application. It then runs them one after another with no window, waiting for each to finish and
' reporting progress to the status box. The third executable runs three times with different
' arguments. The proceed button is enabled again once setup finishes or stops, so the user can
' close the form.
Imports System.Threading
Imports System.Diagnostics

Public Partial Class DriverInit
	
	Sub New()
		' The Me.InitializeComponent call is required for Windows Forms designer support.
		Me.InitializeComponent()
	End Sub
	
	
	Sub DriverInitLoad(ByVal sender As Object, ByVal e As EventArgs)
		' Setup runs off the form's thread, so the window stays responsive while installers run.
		Dim t = New Thread(AddressOf installDrivers)
		t.Start()
	End Sub
	
	
	
	' The status box and the button belong to the form's thread, so the setup thread writes to them
	' through Invoke.
	Private Sub showStatus(msg As String)
		Me.Invoke(Sub() txt_status.AppendText(msg))
	End Sub
	
	Private Sub installDrivers()
		Thread.Sleep(100)
		showStatus("Preparing for first time use..." & vbNewLine)

		Dim file1 As String = My.Application.Info.DirectoryPath & "\vspdxp_install.exe"
		Dim file2 As String = My.Application.Info.DirectoryPath & "\ss_install.exe"
		Dim file3 As String = My.Application.Info.DirectoryPath & "\service_sspliter.exe"
		
		' This counts the installer files found. Any total below 3 aborts before anything runs.
		Dim cnt = 0
		Dim proc = New Process()
		proc.StartInfo.CreateNoWindow = True
		proc.StartInfo.UseShellExecute = False
		
		If IO.File.Exists(file1) Then cnt += 1
		If IO.File.Exists(file2) Then cnt += 1	
		If IO.File.Exists(file3) Then cnt += 1
		
		If cnt <> 3 Then
			showStatus("Cannot find installation files. Unable to initialize.")
			Me.Invoke(Sub() btn_proceed.Enabled = True)
			proc.Dispose()
			Return
		End If
		
		' Exit codes are not checked, so a failing installer does not stop later steps. Only an
		' exception skips the remaining ones.
		Try
			proc.StartInfo.FileName = file1
			showStatus("Installing virtual port drivers..." & vbNewLine)
			proc.Start()
			proc.WaitForExit()
			
			proc.StartInfo.FileName = file2
			showStatus("Installing serial sharing drivers..." & vbNewLine)
			proc.Start()
			proc.WaitForExit()
			
			proc.StartInfo.FileName = file3
			proc.StartInfo.Arguments = "REG " & CHR(34) & "YOUR-LICENSE-KEY" & CHR(34)
			showStatus("Registering..." & vbNewLine)
			proc.Start
			proc.WaitForExit()
			' Arguments is overwritten, so this run and later runs no longer pass the registration
			' arguments.
			proc.StartInfo.Arguments = "install"
			showStatus("Installing splitter..." & vbNewLine)
			proc.Start
			proc.WaitForExit()
			proc.StartInfo.Arguments = "enable"
			showStatus("Starting splitter service..." & vbNewLine)
			proc.Start
			proc.WaitForExit
			
			showStatus("Complete." & vbNewLine)
		Catch ex As Exception 
			showStatus(ex.Message)
		End Try
		proc.Dispose()
		Me.Invoke(Sub() btn_proceed.Enabled = True)
	End Sub
	
	
	Sub Btn_proceedClick(ByVal sender As Object, ByVal e As EventArgs)
		Me.Close()
	End Sub
	
End Class
