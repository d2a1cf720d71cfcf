<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.kWhTimer = New System.Windows.Forms.Timer(Me.components)
        Me.NcdComponent1 = New NCD.NCDComponent(Me.components)
        Me.TurnOnRelayOne = New System.Windows.Forms.Button()
        Me.TurnOffRelayOne = New System.Windows.Forms.Button()
        Me.RelayStatusText = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'kWhTimer
        '
        Me.kWhTimer.Interval = 10000
        '
        'NcdComponent1
        '
        Me.NcdComponent1.BaudRate = 115200
        Me.NcdComponent1.IPAddress = "192.168.0.104"
        Me.NcdComponent1.IsTwoWay = True
        Me.NcdComponent1.Port = 2101
        Me.NcdComponent1.PortName = "COM14"
        Me.NcdComponent1.ReadTimeOut = 100
        Me.NcdComponent1.UsingComPort = True
        '
        'TurnOnRelayOne
        '
        Me.TurnOnRelayOne.Location = New System.Drawing.Point(76, 73)
        Me.TurnOnRelayOne.Name = "TurnOnRelayOne"
        Me.TurnOnRelayOne.Size = New System.Drawing.Size(149, 23)
        Me.TurnOnRelayOne.TabIndex = 0
        Me.TurnOnRelayOne.Text = "Turn On Relay One"
        Me.TurnOnRelayOne.UseVisualStyleBackColor = True
        '
        'TurnOffRelayOne
        '
        Me.TurnOffRelayOne.Location = New System.Drawing.Point(76, 111)
        Me.TurnOffRelayOne.Name = "TurnOffRelayOne"
        Me.TurnOffRelayOne.Size = New System.Drawing.Size(149, 23)
        Me.TurnOffRelayOne.TabIndex = 1
        Me.TurnOffRelayOne.Text = "Turn Off Relay One"
        Me.TurnOffRelayOne.UseVisualStyleBackColor = True
        '
        'RelayStatusText
        '
        Me.RelayStatusText.Location = New System.Drawing.Point(76, 153)
        Me.RelayStatusText.Name = "RelayStatusText"
        Me.RelayStatusText.Size = New System.Drawing.Size(149, 20)
        Me.RelayStatusText.TabIndex = 2
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(736, 266)
        Me.Controls.Add(Me.RelayStatusText)
        Me.Controls.Add(Me.TurnOffRelayOne)
        Me.Controls.Add(Me.TurnOnRelayOne)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Main Form"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents kWhTimer As System.Windows.Forms.Timer
    Friend WithEvents NcdComponent1 As NCD.NCDComponent
    Friend WithEvents TurnOnRelayOne As System.Windows.Forms.Button
    Friend WithEvents TurnOffRelayOne As System.Windows.Forms.Button
    Friend WithEvents RelayStatusText As System.Windows.Forms.TextBox

End Class
