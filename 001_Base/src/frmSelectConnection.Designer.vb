<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectConnection
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSelectConnection))
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cmbPortName = New System.Windows.Forms.ComboBox()
        Me.lbBaudrate = New System.Windows.Forms.Label()
        Me.cmbBaudrate = New System.Windows.Forms.ComboBox()
        Me.label1 = New System.Windows.Forms.Label()
        Me.groupNetwork = New System.Windows.Forms.GroupBox()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.lbPort = New System.Windows.Forms.Label()
        Me.txtNetworkPort = New System.Windows.Forms.TextBox()
        Me.lbIP = New System.Windows.Forms.Label()
        Me.rdComPort = New System.Windows.Forms.RadioButton()
        Me.rdNetwork = New System.Windows.Forms.RadioButton()
        Me.rdProXRServer = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.listViewDevices = New System.Windows.Forms.ListView()
        Me.IP = New System.Windows.Forms.ColumnHeader()
        Me.Mac = New System.Windows.Forms.ColumnHeader()
        Me.DevInfo = New System.Windows.Forms.ColumnHeader()
        Me.FirmwareVersion = New System.Windows.Forms.ColumnHeader()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.P02C1_200HS = New System.Windows.Forms.Button()
        Me.P04C1_200HS = New System.Windows.Forms.Button()
        Me.P06C1_250HS = New System.Windows.Forms.Button()
        Me.chkHighSpeedNetworkProfile = New System.Windows.Forms.CheckBox()
        Me.GroupBox3.SuspendLayout()
        Me.groupNetwork.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cmbPortName)
        Me.GroupBox3.Controls.Add(Me.lbBaudrate)
        Me.GroupBox3.Controls.Add(Me.cmbBaudrate)
        Me.GroupBox3.Controls.Add(Me.label1)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 28)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(550, 81)
        Me.GroupBox3.TabIndex = 0
        Me.GroupBox3.TabStop = False
        '
        'cmbPortName
        '
        Me.cmbPortName.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbPortName.DropDownWidth = 500
        Me.cmbPortName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbPortName.FormattingEnabled = True
        Me.cmbPortName.Location = New System.Drawing.Point(74, 19)
        Me.cmbPortName.Name = "cmbPortName"
        Me.cmbPortName.Size = New System.Drawing.Size(102, 23)
        Me.cmbPortName.TabIndex = 2
        '
        'lbBaudrate
        '
        Me.lbBaudrate.AutoSize = True
        Me.lbBaudrate.Location = New System.Drawing.Point(13, 53)
        Me.lbBaudrate.Name = "lbBaudrate"
        Me.lbBaudrate.Size = New System.Drawing.Size(50, 13)
        Me.lbBaudrate.TabIndex = 4
        Me.lbBaudrate.Text = "Baudrate"
        '
        'cmbBaudrate
        '
        Me.cmbBaudrate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbBaudrate.FormattingEnabled = True
        Me.cmbBaudrate.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200", "230400", "1000000", "2000000"})
        Me.cmbBaudrate.Location = New System.Drawing.Point(74, 50)
        Me.cmbBaudrate.Name = "cmbBaudrate"
        Me.cmbBaudrate.Size = New System.Drawing.Size(102, 24)
        Me.cmbBaudrate.TabIndex = 3
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(18, 22)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(26, 13)
        Me.label1.TabIndex = 4
        Me.label1.Text = "Port"
        '
        'groupNetwork
        '
        Me.groupNetwork.Controls.Add(Me.txtIP)
        Me.groupNetwork.Controls.Add(Me.lbPort)
        Me.groupNetwork.Controls.Add(Me.txtNetworkPort)
        Me.groupNetwork.Controls.Add(Me.lbIP)
        Me.groupNetwork.Location = New System.Drawing.Point(12, 131)
        Me.groupNetwork.Name = "groupNetwork"
        Me.groupNetwork.Size = New System.Drawing.Size(550, 78)
        Me.groupNetwork.TabIndex = 13
        Me.groupNetwork.TabStop = False
        '
        'txtIP
        '
        Me.txtIP.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtIP.Location = New System.Drawing.Point(74, 20)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(127, 22)
        Me.txtIP.TabIndex = 12
        Me.txtIP.Text = "192.168.0.104"
        '
        'lbPort
        '
        Me.lbPort.Location = New System.Drawing.Point(9, 48)
        Me.lbPort.Name = "lbPort"
        Me.lbPort.Size = New System.Drawing.Size(61, 17)
        Me.lbPort.TabIndex = 9
        Me.lbPort.Text = "Listen Port"
        '
        'txtNetworkPort
        '
        Me.txtNetworkPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNetworkPort.Location = New System.Drawing.Point(74, 45)
        Me.txtNetworkPort.Name = "txtNetworkPort"
        Me.txtNetworkPort.Size = New System.Drawing.Size(127, 22)
        Me.txtNetworkPort.TabIndex = 11
        Me.txtNetworkPort.Text = "2101"
        '
        'lbIP
        '
        Me.lbIP.Location = New System.Drawing.Point(18, 22)
        Me.lbIP.Name = "lbIP"
        Me.lbIP.Size = New System.Drawing.Size(52, 17)
        Me.lbIP.TabIndex = 10
        Me.lbIP.Text = "IP Adress"
        '
        'rdComPort
        '
        Me.rdComPort.AutoSize = True
        Me.rdComPort.Checked = True
        Me.rdComPort.Location = New System.Drawing.Point(12, 12)
        Me.rdComPort.Name = "rdComPort"
        Me.rdComPort.Size = New System.Drawing.Size(68, 17)
        Me.rdComPort.TabIndex = 14
        Me.rdComPort.TabStop = True
        Me.rdComPort.Text = "Com Port"
        Me.rdComPort.UseVisualStyleBackColor = True
        '
        'rdNetwork
        '
        Me.rdNetwork.AutoSize = True
        Me.rdNetwork.Location = New System.Drawing.Point(12, 115)
        Me.rdNetwork.Name = "rdNetwork"
        Me.rdNetwork.Size = New System.Drawing.Size(65, 17)
        Me.rdNetwork.TabIndex = 14
        Me.rdNetwork.Text = "Network"
        Me.rdNetwork.UseVisualStyleBackColor = True
        '
        'rdProXRServer
        '
        Me.rdProXRServer.AutoSize = True
        Me.rdProXRServer.Enabled = False
        Me.rdProXRServer.Location = New System.Drawing.Point(12, 215)
        Me.rdProXRServer.Name = "rdProXRServer"
        Me.rdProXRServer.Size = New System.Drawing.Size(167, 17)
        Me.rdProXRServer.TabIndex = 14
        Me.rdProXRServer.Text = "Discovered Network Devices:"
        Me.rdProXRServer.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.listViewDevices)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 232)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(550, 136)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        '
        'listViewDevices
        '
        Me.listViewDevices.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.IP, Me.Mac, Me.DevInfo, Me.FirmwareVersion})
        Me.listViewDevices.Enabled = False
        Me.listViewDevices.FullRowSelect = True
        Me.listViewDevices.HideSelection = False
        Me.listViewDevices.Location = New System.Drawing.Point(7, 14)
        Me.listViewDevices.Name = "listViewDevices"
        Me.listViewDevices.Size = New System.Drawing.Size(536, 115)
        Me.listViewDevices.TabIndex = 2
        Me.listViewDevices.UseCompatibleStateImageBehavior = False
        Me.listViewDevices.View = System.Windows.Forms.View.Details
        '
        'IP
        '
        Me.IP.Text = "IP"
        Me.IP.Width = 113
        '
        'Mac
        '
        Me.Mac.Text = "Mac/ZigBee Address"
        Me.Mac.Width = 147
        '
        'DevInfo
        '
        Me.DevInfo.Text = "Device Infomation"
        Me.DevInfo.Width = 159
        '
        'FirmwareVersion
        '
        Me.FirmwareVersion.Text = "FirmwareVersion"
        Me.FirmwareVersion.Width = 228
        '
        'btnOK
        '
        Me.btnOK.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnOK.Location = New System.Drawing.Point(330, 376)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(105, 31)
        Me.btnOK.TabIndex = 15
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = False
        '
        'Button2
        '
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Location = New System.Drawing.Point(448, 376)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(105, 29)
        Me.Button2.TabIndex = 15
        Me.Button2.Text = "Cancel"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.P02C1_200HS)
        Me.GroupBox2.Controls.Add(Me.P04C1_200HS)
        Me.GroupBox2.Controls.Add(Me.P06C1_250HS)
        Me.GroupBox2.Location = New System.Drawing.Point(568, 81)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(153, 301)
        Me.GroupBox2.TabIndex = 16
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Burn Firmware into Device"
        '
        'P02C1_200HS
        '
        Me.P02C1_200HS.Location = New System.Drawing.Point(6, 19)
        Me.P02C1_200HS.Name = "P02C1_200HS"
        Me.P02C1_200HS.Size = New System.Drawing.Size(141, 23)
        Me.P02C1_200HS.TabIndex = 19
        Me.P02C1_200HS.Text = "P02C1-200HS"
        Me.P02C1_200HS.UseVisualStyleBackColor = True
        '
        'P04C1_200HS
        '
        Me.P04C1_200HS.Location = New System.Drawing.Point(6, 48)
        Me.P04C1_200HS.Name = "P04C1_200HS"
        Me.P04C1_200HS.Size = New System.Drawing.Size(141, 23)
        Me.P04C1_200HS.TabIndex = 18
        Me.P04C1_200HS.Text = "P04C1-200HS"
        Me.P04C1_200HS.UseVisualStyleBackColor = True
        '
        'P06C1_250HS
        '
        Me.P06C1_250HS.Location = New System.Drawing.Point(6, 77)
        Me.P06C1_250HS.Name = "P06C1_250HS"
        Me.P06C1_250HS.Size = New System.Drawing.Size(141, 23)
        Me.P06C1_250HS.TabIndex = 17
        Me.P06C1_250HS.Text = "P06C1-250HS"
        Me.P06C1_250HS.UseVisualStyleBackColor = True
        '
        'chkHighSpeedNetworkProfile
        '
        Me.chkHighSpeedNetworkProfile.Checked = True
        Me.chkHighSpeedNetworkProfile.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkHighSpeedNetworkProfile.Location = New System.Drawing.Point(147, 112)
        Me.chkHighSpeedNetworkProfile.Name = "chkHighSpeedNetworkProfile"
        Me.chkHighSpeedNetworkProfile.Size = New System.Drawing.Size(288, 25)
        Me.chkHighSpeedNetworkProfile.TabIndex = 474
        Me.chkHighSpeedNetworkProfile.Text = "High speed network profile for ethernet mdoule. "
        Me.chkHighSpeedNetworkProfile.UseVisualStyleBackColor = True
        '
        'frmSelectConnection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(569, 419)
        Me.Controls.Add(Me.chkHighSpeedNetworkProfile)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.rdComPort)
        Me.Controls.Add(Me.groupNetwork)
        Me.Controls.Add(Me.rdNetwork)
        Me.Controls.Add(Me.rdProXRServer)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmSelectConnection"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Connection"
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.groupNetwork.ResumeLayout(False)
        Me.groupNetwork.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Private WithEvents cmbPortName As System.Windows.Forms.ComboBox
    Private WithEvents lbBaudrate As System.Windows.Forms.Label
    Private WithEvents cmbBaudrate As System.Windows.Forms.ComboBox
    Private WithEvents label1 As System.Windows.Forms.Label
    Private WithEvents groupNetwork As System.Windows.Forms.GroupBox
    Private WithEvents txtIP As System.Windows.Forms.TextBox
    Private WithEvents lbPort As System.Windows.Forms.Label
    Private WithEvents txtNetworkPort As System.Windows.Forms.TextBox
    Private WithEvents lbIP As System.Windows.Forms.Label
    Private WithEvents rdComPort As System.Windows.Forms.RadioButton
    Private WithEvents rdNetwork As System.Windows.Forms.RadioButton
    Private WithEvents rdProXRServer As System.Windows.Forms.RadioButton
    Private WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Private WithEvents listViewDevices As System.Windows.Forms.ListView
    Private WithEvents IP As System.Windows.Forms.ColumnHeader
    Private WithEvents Mac As System.Windows.Forms.ColumnHeader
    Private WithEvents FirmwareVersion As System.Windows.Forms.ColumnHeader
    Friend WithEvents DevInfo As System.Windows.Forms.ColumnHeader
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents P06C1_250HS As System.Windows.Forms.Button
    Friend WithEvents P02C1_200HS As System.Windows.Forms.Button
    Friend WithEvents P04C1_200HS As System.Windows.Forms.Button
    Friend WithEvents chkHighSpeedNetworkProfile As System.Windows.Forms.CheckBox
End Class
