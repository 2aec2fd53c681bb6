Imports System.Threading
Imports PortManager

''' <summary>
''' PortManager's main window in the test process, under Xvfb, driven through its own handlers,
''' with a splitter state file of the test's own.
''' </summary>
Public Class PortManagerTests
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates an empty file, so a test that writes no state starts with no bundle
    ''' at all.
    ''' </summary>
    Private ReadOnly statePath As String = Path.GetTempFileName()
    Private form As MainForm

    Public Sub New()
        ' The variable is set before any MainForm is built, so the window reads and writes this
        ' file instead of the default state.
        Environment.SetEnvironmentVariable("SERIAL_SPLITTER_STATE", statePath)
        ' Every control is to be touched only from the thread that made it.
        Control.CheckForIllegalCrossThreadCalls = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The flag is static, so it is turned off again and other tests in the process don't get
        ' cross-thread checks.
        Control.CheckForIllegalCrossThreadCalls = False
        If form IsNot Nothing AndAlso Not form.IsDisposed Then form.Dispose()
    End Sub

    Private Function Ctl(Of T As Control)(name As String) As T
        ' Find with True also searches nested containers. The first match is taken, and a missing
        ' name throws.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' DoEvents keeps this thread's message loop running while waiting, so the form can load and
    ''' its modal dialog can run. After 20 seconds the assertion fails with the awaited step in its
    ''' message.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean), what As String)
        Dim until As DateTime = DateTime.Now.AddSeconds(20)
        While Not condition()
            Assert.True(DateTime.Now < until, "timed out waiting for " & what)
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' Opens the window and answers the first-time setup dialog, as a user would. The dialog is
    ''' modal on this thread, inside WaitFor's DoEvents, so another thread answers it.
    ''' </summary>
    Private Sub Start()
        form = New MainForm()
        Dim steps As String = Nothing
        ' The thread polls for a visible setup dialog until its proceed button is enabled, which
        ' means the steps are done. It then works on the dialog through Invoke, because
        ' cross-thread checks are on.
        Dim answer As New Thread(Sub()
                                     Dim setup As DriverInit = Nothing
                                     While setup Is Nothing OrElse Not setup.Controls("btn_proceed").Enabled
                                         Thread.Sleep(50)
                                         setup = Application.OpenForms.OfType(Of DriverInit)().FirstOrDefault(Function(f) f.Visible)
                                     End While
                                     setup.Invoke(Sub()
                                                      ' The status text is copied before proceeding,
                                                      ' because the dialog is gone afterwards. The asserts
                                                      ' below read the copy.
                                                      steps = setup.Controls("txt_status").Text
                                                      setup.Btn_proceedClick(Nothing, EventArgs.Empty)
                                                  End Sub)
                                 End Sub)
        answer.IsBackground = True
        answer.Start()
        form.Show()
        ' The window counts as loaded once either commit or reset is enabled; a first start needs
        ' commit and an existing bundle needs reset.
        WaitFor(Function() Ctl(Of Button)("btn_commit").Enabled OrElse Ctl(Of Button)("btn_reset").Enabled, "the main window to load")
        Assert.Contains("Installing virtual port drivers...", steps)
        Assert.Contains("Complete.", steps)
    End Sub

    Private Function TreeText() As String
        Dim sb As New Text.StringBuilder()
        ' walk starts as Nothing so the lambda can call itself. Each level adds two spaces, and
        ' each node is written as "text [image key]".
        Dim walk As Action(Of TreeNodeCollection, String) = Nothing
        walk = Sub(nodes, indent)
                   For Each n As TreeNode In nodes
                       sb.Append(indent & n.Text & " [" & n.ImageKey & "]" & vbLf)
                       walk(n.Nodes, indent & "  ")
                   Next
               End Sub
        walk(Ctl(Of TreeView)("treeView1").Nodes, "")
        Return sb.ToString()
    End Function

    <Fact>
    Public Sub StartWithoutTheBundleOffersTheFreeNames()
        ' The bundle here has another name, so it isn't taken as the window's own. Its two ports
        ' are only left out of the free names.
        File.WriteAllText(statePath, "bundle LiveCloud COM Ports" & vbLf & "port 0 2 COM20" & vbLf & "port 1 2 COM21" & vbLf)
        Start()
        Dim combo As ComboBox = Ctl(Of ComboBox)("cbo_input")
        Assert.Equal("COM22", combo.SelectedItem)
        Assert.DoesNotContain("COM20", combo.Items.Cast(Of String)())
        Assert.DoesNotContain("COM21", combo.Items.Cast(Of String)())
        Assert.Equal(254, combo.Items.Count)
        Assert.True(Ctl(Of Button)("btn_commit").Enabled)
        ' With no bundle of its own, only building is offered.
        Assert.False(Ctl(Of Button)("btn_reset").Enabled)
    End Sub

    <Fact>
    Public Sub StartWithTheBundleShowsItInTheTree()
        File.WriteAllText(statePath, "real COM5" & vbLf & "bundle QuariRia COM Ports" & vbLf & "port 0 1 COM5" & vbLf & "port 1 2 COM30" & vbLf &
                          "port 1 2 COM31" & vbLf & "main 1 COM31" & vbLf)
        Start()
        ' As the expected tree shows, "port 0" lines go under IN and "port 1" under OUT. Kind 1
        ' takes Real images and kind 2 Virtual ones, and a Main image marks a main port.
        Assert.Equal("QuariRia COM Ports [bundle.bmp]" & vbLf & "  IN [in.bmp]" & vbLf & "    COM5 [RealMain.bmp]" & vbLf &
                     "  OUT [out.bmp]" & vbLf & "    COM30 [Virtual.bmp]" & vbLf & "    COM31 [VirtualMain.bmp]" & vbLf, TreeText())
        Assert.True(Ctl(Of Button)("btn_reset").Enabled)
        ' The input choice follows the existing bundle's input port.
        Assert.Equal("COM5", Ctl(Of ComboBox)("cbo_input").SelectedItem)
    End Sub

    <Fact>
    Public Sub BuildCreatesTheBundleAndShowsIt()
        Start()
        ' The default choices build a bundle with input COM20 and outputs COM21 and COM22.
        form.Btn_commitClick(Nothing, EventArgs.Empty)
        ' Line endings are normalised so the comparison holds whether the file uses CR LF or LF.
        Dim state As String = File.ReadAllText(statePath).Replace(vbCrLf, vbLf)
        Assert.Equal("bundle QuariRia COM Ports" & vbLf & "port 0 2 COM20" & vbLf & "port 1 2 COM21" & vbLf & "port 1 2 COM22" & vbLf, state)
        Assert.Contains("port 'COM22' was added to 'QuariRia COM Ports'", Ctl(Of TextBox)("txtbox_error").Text)
        Assert.StartsWith("QuariRia COM Ports [bundle.bmp]" & vbLf & "  IN [in.bmp]" & vbLf & "    COM20 [VirtualMain.bmp]", TreeText())
        Assert.True(Ctl(Of Button)("btn_reset").Enabled)
        Assert.False(Ctl(Of Button)("btn_commit").Enabled)
        ' A rebuild with another input lists each output once.
        Ctl(Of ComboBox)("cbo_input").SelectedItem = "COM25"
        ' The second build replaces the input line and keeps each output only once.
        form.Btn_commitClick(Nothing, EventArgs.Empty)
        Assert.Equal("bundle QuariRia COM Ports" & vbLf & "port 0 2 COM25" & vbLf & "port 1 2 COM21" & vbLf & "port 1 2 COM22" & vbLf,
                     File.ReadAllText(statePath).Replace(vbCrLf, vbLf))
    End Sub

    <Fact>
    Public Sub ResetDeletesTheBundleAfterYes()
        File.WriteAllText(statePath, "bundle QuariRia COM Ports" & vbLf & "port 0 2 COM20" & vbLf & "port 1 2 COM21" & vbLf)
        Start()
        ' The confirmation box is modal and blocks Btn_resetClick on this thread, so another
        ' thread finds it by title and clicks Yes through Invoke.
        Dim answer As New Thread(Sub()
                                     Dim box As Form = Nothing
                                     While box Is Nothing
                                         Thread.Sleep(50)
                                         box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Configurator")
                                     End While
                                     ' "&" is removed because the button text may carry a mnemonic
                                     ' marker.
                                     Dim yes As Button = box.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "Yes")
                                     box.Invoke(Sub() yes.PerformClick())
                                 End Sub)
        answer.Start()
        form.Btn_resetClick(Nothing, EventArgs.Empty)
        Assert.Equal("", File.ReadAllText(statePath).Trim())
        Assert.Equal("", TreeText())
        ' After the reset, the default choices come back as on a first start.
        Assert.Equal("COM20", Ctl(Of ComboBox)("cbo_input").SelectedItem)
        Assert.True(Ctl(Of Button)("btn_commit").Enabled)
        Assert.False(Ctl(Of Button)("btn_reset").Enabled)
    End Sub

    <Fact>
    Public Sub CancelClosesTheWindow()
        Start()
        form.Btn_cancelClick(Nothing, EventArgs.Empty)
        ' Cancel disposes the window rather than just hiding it.
        Assert.True(form.IsDisposed)
    End Sub

End Class
