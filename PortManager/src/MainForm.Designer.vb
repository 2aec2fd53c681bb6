Partial Class MainForm
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Designer variable used to keep track of non-visual components.
	''' </summary>
	Private components As System.ComponentModel.IContainer
	
	''' <summary>
	''' Disposes resources used by the form.
	''' </summary>
	''' <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing Then
			If components IsNot Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub
	
	''' <summary>
	''' This method is required for Windows Forms designer support.
	''' Do not change the method contents inside the source code editor. The Forms designer might
	''' not be able to load this method if it was changed manually.
	''' </summary>
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
		Me.cbo_input = New System.Windows.Forms.ComboBox()
		Me.lbl_input = New System.Windows.Forms.Label()
		Me.groupBox_input = New System.Windows.Forms.GroupBox()
		Me.txtbox_error = New System.Windows.Forms.TextBox()
		Me.btn_commit = New System.Windows.Forms.Button()
		Me.btn_cancel = New System.Windows.Forms.Button()
		Me.treeView1 = New System.Windows.Forms.TreeView()
		Me.mainImgList = New System.Windows.Forms.ImageList(Me.components)
		Me.btn_reset = New System.Windows.Forms.Button()
		Me.groupBox_input.SuspendLayout
		Me.SuspendLayout
		'
		'cbo_input
		'
		Me.cbo_input.FormattingEnabled = true
		Me.cbo_input.Location = New System.Drawing.Point(6, 50)
		Me.cbo_input.Name = "cbo_input"
		Me.cbo_input.Size = New System.Drawing.Size(75, 21)
		Me.cbo_input.TabIndex = 0
		AddHandler Me.cbo_input.SelectedIndexChanged, AddressOf Me.bundleChanged
		'
		'lbl_input
		'
		Me.lbl_input.Location = New System.Drawing.Point(6, 16)
		Me.lbl_input.Name = "lbl_input"
		Me.lbl_input.Size = New System.Drawing.Size(249, 31)
		Me.lbl_input.TabIndex = 1
		Me.lbl_input.Text = "Select the COM port of your preferred device, or let the bundle manager automatic"& _ 
		"ally select one."
		'
		'groupBox_input
		'
		Me.groupBox_input.Controls.Add(Me.cbo_input)
		Me.groupBox_input.Controls.Add(Me.lbl_input)
		Me.groupBox_input.Location = New System.Drawing.Point(169, 12)
		Me.groupBox_input.Name = "groupBox_input"
		Me.groupBox_input.Size = New System.Drawing.Size(261, 82)
		Me.groupBox_input.TabIndex = 2
		Me.groupBox_input.TabStop = false
		Me.groupBox_input.Text = "Input"
		'
		'txtbox_error
		'
		Me.txtbox_error.Location = New System.Drawing.Point(169, 100)
		Me.txtbox_error.Multiline = true
		Me.txtbox_error.Name = "txtbox_error"
		Me.txtbox_error.ReadOnly = true
		Me.txtbox_error.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		Me.txtbox_error.Size = New System.Drawing.Size(261, 66)
		Me.txtbox_error.TabIndex = 4
		'
		'btn_commit
		'
		Me.btn_commit.Enabled = false
		Me.btn_commit.Location = New System.Drawing.Point(355, 172)
		Me.btn_commit.Name = "btn_commit"
		Me.btn_commit.Size = New System.Drawing.Size(75, 23)
		Me.btn_commit.TabIndex = 4
		Me.btn_commit.Text = "Build"
		Me.btn_commit.UseVisualStyleBackColor = true
		AddHandler Me.btn_commit.Click, AddressOf Me.Btn_commitClick
		'
		'btn_cancel
		'
		Me.btn_cancel.Location = New System.Drawing.Point(169, 172)
		Me.btn_cancel.Name = "btn_cancel"
		Me.btn_cancel.Size = New System.Drawing.Size(75, 23)
		Me.btn_cancel.TabIndex = 6
		Me.btn_cancel.Text = "Cancel"
		Me.btn_cancel.UseVisualStyleBackColor = true
		AddHandler Me.btn_cancel.Click, AddressOf Me.Btn_cancelClick
		'
		'treeView1
		'
		Me.treeView1.ImageIndex = 0
		Me.treeView1.ImageList = Me.mainImgList
		Me.treeView1.Location = New System.Drawing.Point(12, 12)
		Me.treeView1.Name = "treeView1"
		Me.treeView1.SelectedImageIndex = 0
		Me.treeView1.Size = New System.Drawing.Size(151, 154)
		Me.treeView1.TabIndex = 7
		'
		'mainImgList
		'
		Me.mainImgList.ImageStream = CType(resources.GetObject("mainImgList.ImageStream"),System.Windows.Forms.ImageListStreamer)
		Me.mainImgList.TransparentColor = System.Drawing.Color.Transparent
		Me.mainImgList.Images.SetKeyName(0, "Bundle.bmp")
		Me.mainImgList.Images.SetKeyName(1, "in.bmp")
		Me.mainImgList.Images.SetKeyName(2, "out.bmp")
		Me.mainImgList.Images.SetKeyName(3, "Real.bmp")
		Me.mainImgList.Images.SetKeyName(4, "RealMain.bmp")
		Me.mainImgList.Images.SetKeyName(5, "Virtual.bmp")
		Me.mainImgList.Images.SetKeyName(6, "VirtualMain.bmp")
		Me.mainImgList.Images.SetKeyName(7, "Shared.bmp")
		Me.mainImgList.Images.SetKeyName(8, "SharedMain.bmp")
		Me.mainImgList.Images.SetKeyName(9, "RealFailed.bmp")
		Me.mainImgList.Images.SetKeyName(10, "RealMainFailed.bmp")
		Me.mainImgList.Images.SetKeyName(11, "SharedFailed.bmp")
		Me.mainImgList.Images.SetKeyName(12, "SharedMainFailed.bmp")
		Me.mainImgList.Images.SetKeyName(13, "VirtualMain.bmp")
		Me.mainImgList.Images.SetKeyName(14, "VirtualFailed.bmp")
		Me.mainImgList.Images.SetKeyName(15, "Apps.bmp")
		Me.mainImgList.Images.SetKeyName(16, "App.bmp")
		Me.mainImgList.Images.SetKeyName(17, "rwc.bmp")
		Me.mainImgList.Images.SetKeyName(18, "recieve.bmp")
		Me.mainImgList.Images.SetKeyName(19, "sent.bmp")
		'
		'btn_reset
		'
		Me.btn_reset.Enabled = false
		Me.btn_reset.Location = New System.Drawing.Point(12, 172)
		Me.btn_reset.Name = "btn_reset"
		Me.btn_reset.Size = New System.Drawing.Size(151, 23)
		Me.btn_reset.TabIndex = 8
		Me.btn_reset.Text = "Reset"
		Me.btn_reset.UseVisualStyleBackColor = true
		AddHandler Me.btn_reset.Click, AddressOf Me.Btn_resetClick
		'
		'MainForm
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.AutoSize = true
		Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
		Me.ClientSize = New System.Drawing.Size(598, 367)
		Me.Controls.Add(Me.btn_reset)
		Me.Controls.Add(Me.txtbox_error)
		Me.Controls.Add(Me.treeView1)
		Me.Controls.Add(Me.btn_cancel)
		Me.Controls.Add(Me.btn_commit)
		Me.Controls.Add(Me.groupBox_input)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
		Me.MaximizeBox = false
		Me.MinimizeBox = false
		Me.Name = "MainForm"
		Me.Text = "COM Port Bundle Manager"
		AddHandler Load, AddressOf Me.MainFormLoad
		Me.groupBox_input.ResumeLayout(false)
		Me.ResumeLayout(false)
		Me.PerformLayout
	End Sub
	Private groupBox_input As System.Windows.Forms.GroupBox
	Private lbl_input As System.Windows.Forms.Label
	Private cbo_input As System.Windows.Forms.ComboBox
	Private btn_commit As System.Windows.Forms.Button
	Private mainImgList As System.Windows.Forms.ImageList
	Private treeView1 As System.Windows.Forms.TreeView
	Private btn_cancel As System.Windows.Forms.Button
	Private txtbox_error As System.Windows.Forms.TextBox
	Private btn_reset As System.Windows.Forms.Button
End Class
