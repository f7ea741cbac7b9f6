<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing AndAlso components IsNot Nothing Then
			components.Dispose()
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.cmdStart = New System.Windows.Forms.Button()
		Me.cmdStop = New System.Windows.Forms.Button()
		Me.cmdClose = New System.Windows.Forms.Button()
		Me.lblStatus = New System.Windows.Forms.Label()
		Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
		Me.lblPorts = New System.Windows.Forms.Label()
		Me.lblState = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		'
		'cmdStart
		'
		Me.cmdStart.Location = New System.Drawing.Point(87, 41)
		Me.cmdStart.Name = "cmdStart"
		Me.cmdStart.Size = New System.Drawing.Size(84, 26)
		Me.cmdStart.TabIndex = 1
		Me.cmdStart.Text = "Start"
		Me.cmdStart.UseVisualStyleBackColor = True
		'
		'cmdStop
		'
		Me.cmdStop.Location = New System.Drawing.Point(191, 40)
		Me.cmdStop.Name = "cmdStop"
		Me.cmdStop.Size = New System.Drawing.Size(93, 27)
		Me.cmdStop.TabIndex = 2
		Me.cmdStop.Text = "Stop"
		Me.cmdStop.UseVisualStyleBackColor = True
		'
		'cmdClose
		'
		Me.cmdClose.Location = New System.Drawing.Point(319, 12)
		Me.cmdClose.Name = "cmdClose"
		Me.cmdClose.Size = New System.Drawing.Size(92, 27)
		Me.cmdClose.TabIndex = 3
		Me.cmdClose.Text = "Close"
		Me.cmdClose.UseVisualStyleBackColor = True
		'
		'lblStatus
		'
		Me.lblStatus.Location = New System.Drawing.Point(6, 16)
		Me.lblStatus.Name = "lblStatus"
		Me.lblStatus.Size = New System.Drawing.Size(70, 17)
		Me.lblStatus.TabIndex = 4
		Me.lblStatus.Text = "Status"
		Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'Timer1
		'
		Me.Timer1.Enabled = True
		Me.Timer1.Interval = 1000
		'
		'lblPorts
		'
		Me.lblPorts.Location = New System.Drawing.Point(9, 81)
		Me.lblPorts.Name = "lblPorts"
		Me.lblPorts.Size = New System.Drawing.Size(390, 42)
		Me.lblPorts.TabIndex = 5
		Me.lblPorts.Text = "Port info"
		'
		'lblState
		'
		Me.lblState.BackColor = System.Drawing.Color.White
		Me.lblState.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.lblState.Location = New System.Drawing.Point(87, 12)
		Me.lblState.Name = "lblState"
		Me.lblState.Size = New System.Drawing.Size(226, 22)
		Me.lblState.TabIndex = 6
		Me.lblState.Text = "Label1"
		'
		'Form1
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(423, 139)
		Me.Controls.Add(Me.lblState)
		Me.Controls.Add(Me.lblPorts)
		Me.Controls.Add(Me.lblStatus)
		Me.Controls.Add(Me.cmdClose)
		Me.Controls.Add(Me.cmdStop)
		Me.Controls.Add(Me.cmdStart)
		Me.Name = "Form1"
		Me.Text = "QM Network Server Control"
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents cmdStart As System.Windows.Forms.Button
	Friend WithEvents cmdStop As System.Windows.Forms.Button
	Friend WithEvents cmdClose As System.Windows.Forms.Button
	Friend WithEvents lblStatus As System.Windows.Forms.Label
	Friend WithEvents Timer1 As System.Windows.Forms.Timer
	Friend WithEvents lblPorts As System.Windows.Forms.Label
	Friend WithEvents lblState As System.Windows.Forms.Label

End Class
