Partial Class VISAExample
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents List1 As System.Windows.Forms.ListBox
    Friend WithEvents GetReadings As System.Windows.Forms.Button
    Friend WithEvents lanaddr As System.Windows.Forms.TextBox
    Friend WithEvents EndProg As System.Windows.Forms.Button
    Friend WithEvents USBType As System.Windows.Forms.RadioButton
    Friend WithEvents label2 As System.Windows.Forms.Label
    Friend WithEvents usbaddr As System.Windows.Forms.TextBox
    Friend WithEvents LANType As System.Windows.Forms.RadioButton
    Friend WithEvents label3 As System.Windows.Forms.Label
    Friend WithEvents label4 As System.Windows.Forms.Label
    Friend WithEvents gpibaddr As System.Windows.Forms.TextBox
    Friend WithEvents GPIBType As System.Windows.Forms.RadioButton
    Friend WithEvents SelectIOType As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.List1 = New System.Windows.Forms.ListBox
        Me.GetReadings = New System.Windows.Forms.Button
        Me.EndProg = New System.Windows.Forms.Button
        Me.SelectIOType = New System.Windows.Forms.GroupBox
        Me.LANType = New System.Windows.Forms.RadioButton
        Me.USBType = New System.Windows.Forms.RadioButton
        Me.GPIBType = New System.Windows.Forms.RadioButton
        Me.lanaddr = New System.Windows.Forms.TextBox
        Me.usbaddr = New System.Windows.Forms.TextBox
        Me.gpibaddr = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.label4 = New System.Windows.Forms.Label
        Me.label3 = New System.Windows.Forms.Label
        Me.label2 = New System.Windows.Forms.Label
        Me.SelectIOType.SuspendLayout()
        Me.SuspendLayout()
        '
        'List1
        '
        Me.List1.Location = New System.Drawing.Point(44, 120)
        Me.List1.Name = "List1"
        Me.List1.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.List1.Size = New System.Drawing.Size(320, 134)
        Me.List1.TabIndex = 99
        Me.List1.TabStop = False
        '
        'GetReadings
        '
        Me.GetReadings.Location = New System.Drawing.Point(156, 264)
        Me.GetReadings.Name = "GetReadings"
        Me.GetReadings.Size = New System.Drawing.Size(96, 32)
        Me.GetReadings.TabIndex = 4
        Me.GetReadings.Text = "Get Readings"
        '
        'EndProg
        '
        Me.EndProg.Location = New System.Drawing.Point(156, 304)
        Me.EndProg.Name = "EndProg"
        Me.EndProg.Size = New System.Drawing.Size(96, 32)
        Me.EndProg.TabIndex = 5
        Me.EndProg.Text = "Exit"
        '
        'SelectIOType
        '
        Me.SelectIOType.Controls.Add(Me.LANType)
        Me.SelectIOType.Controls.Add(Me.USBType)
        Me.SelectIOType.Controls.Add(Me.GPIBType)
        Me.SelectIOType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SelectIOType.Location = New System.Drawing.Point(8, 24)
        Me.SelectIOType.Name = "SelectIOType"
        Me.SelectIOType.Size = New System.Drawing.Size(104, 88)
        Me.SelectIOType.TabIndex = 1
        Me.SelectIOType.TabStop = False
        Me.SelectIOType.Text = "Select I/O Type"
        '
        'LANType
        '
        Me.LANType.Location = New System.Drawing.Point(24, 64)
        Me.LANType.Name = "LANType"
        Me.LANType.Size = New System.Drawing.Size(57, 17)
        Me.LANType.TabIndex = 2
        Me.LANType.Text = "LAN"
        '
        'USBType
        '
        Me.USBType.Location = New System.Drawing.Point(24, 40)
        Me.USBType.Name = "USBType"
        Me.USBType.Size = New System.Drawing.Size(57, 17)
        Me.USBType.TabIndex = 1
        Me.USBType.Text = "USB"
        '
        'GPIBType
        '
        Me.GPIBType.Checked = True
        Me.GPIBType.Location = New System.Drawing.Point(24, 16)
        Me.GPIBType.Name = "GPIBType"
        Me.GPIBType.Size = New System.Drawing.Size(64, 17)
        Me.GPIBType.TabIndex = 0
        Me.GPIBType.TabStop = True
        Me.GPIBType.Text = "GPIB"
        '
        'lanaddr
        '
        Me.lanaddr.Location = New System.Drawing.Point(112, 88)
        Me.lanaddr.Name = "lanaddr"
        Me.lanaddr.Size = New System.Drawing.Size(128, 20)
        Me.lanaddr.TabIndex = 3
        Me.lanaddr.Text = "TCPIP0::<IP>"
        '
        'usbaddr
        '
        Me.usbaddr.Location = New System.Drawing.Point(112, 64)
        Me.usbaddr.Name = "usbaddr"
        Me.usbaddr.Size = New System.Drawing.Size(128, 20)
        Me.usbaddr.TabIndex = 2
        Me.usbaddr.Text = "USB0::2391::2567::<sn>"
        '
        'gpibaddr
        '
        Me.gpibaddr.Location = New System.Drawing.Point(112, 40)
        Me.gpibaddr.Name = "gpibaddr"
        Me.gpibaddr.Size = New System.Drawing.Size(128, 20)
        Me.gpibaddr.TabIndex = 0
        Me.gpibaddr.Text = "GPIB0::22"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(401, 16)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = "Select the I/O type and enter the appropriate data; then click on ""Get Readings"""
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'label4
        '
        Me.label4.Location = New System.Drawing.Point(256, 88)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(152, 17)
        Me.label4.TabIndex = 48
        Me.label4.Text = "<IP> = DMM IP address"
        Me.label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'label3
        '
        Me.label3.Location = New System.Drawing.Point(256, 64)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(160, 17)
        Me.label3.TabIndex = 47
        Me.label3.Text = "<sn> = DMM serial number"
        Me.label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'label2
        '
        Me.label2.Location = New System.Drawing.Point(256, 40)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(160, 17)
        Me.label2.TabIndex = 46
        Me.label2.Text = "22 = default GPIB address"
        Me.label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'VISAExample
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(408, 357)
        Me.Controls.Add(Me.lanaddr)
        Me.Controls.Add(Me.usbaddr)
        Me.Controls.Add(Me.gpibaddr)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.label4)
        Me.Controls.Add(Me.label3)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.SelectIOType)
        Me.Controls.Add(Me.EndProg)
        Me.Controls.Add(Me.GetReadings)
        Me.Controls.Add(Me.List1)
        Me.Name = "VISAExample"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VISA Example"
        Me.SelectIOType.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
