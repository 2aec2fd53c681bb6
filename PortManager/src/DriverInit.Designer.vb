Partial Class DriverInit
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
Me.btn_proceed = New System.Windows.Forms.Button()
Me.txt_status = New System.Windows.Forms.TextBox()
Me.SuspendLayout
'
'btn_proceed
'
Me.btn_proceed.Enabled = false
Me.btn_proceed.Location = New System.Drawing.Point(267, 176)
Me.btn_proceed.Name = "btn_proceed"
Me.btn_proceed.Size = New System.Drawing.Size(75, 23)
Me.btn_proceed.TabIndex = 0
Me.btn_proceed.Text = "OK"
Me.btn_proceed.UseVisualStyleBackColor = true
AddHandler Me.btn_proceed.Click, AddressOf Me.Btn_proceedClick
'
'txt_status
'
Me.txt_status.Location = New System.Drawing.Point(12, 12)
Me.txt_status.Multiline = true
Me.txt_status.Name = "txt_status"
Me.txt_status.ReadOnly = true
Me.txt_status.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
Me.txt_status.Size = New System.Drawing.Size(330, 158)
Me.txt_status.TabIndex = 1
'
'DriverInit
'
Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
Me.ClientSize = New System.Drawing.Size(354, 211)
Me.ControlBox = false
Me.Controls.Add(Me.txt_status)
Me.Controls.Add(Me.btn_proceed)
Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
Me.MaximizeBox = false
Me.MinimizeBox = false
Me.Name = "DriverInit"
Me.Text = "Initial Setup"
AddHandler Load, AddressOf Me.DriverInitLoad
Me.ResumeLayout(false)
Me.PerformLayout
End Sub
	Private txt_status As System.Windows.Forms.TextBox
	Private btn_proceed As System.Windows.Forms.Button
End Class
