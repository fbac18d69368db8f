<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmIPSet
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbMac = New System.Windows.Forms.Label()
        Me.txtMAC = New System.Windows.Forms.TextBox()
        Me.lbAutoIP = New System.Windows.Forms.Label()
        Me.chkDHCP = New System.Windows.Forms.CheckBox()
        Me.lblIP = New System.Windows.Forms.Label()
        Me.lbMask = New System.Windows.Forms.Label()
        Me.lbGateway = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lbTCPPort = New System.Windows.Forms.Label()
        Me.txtTCP = New System.Windows.Forms.NumericUpDown()
        Me.txtUDP = New System.Windows.Forms.NumericUpDown()
        Me.lbUDPPort = New System.Windows.Forms.Label()
        Me.butSave = New System.Windows.Forms.Button()
        Me.butExit = New System.Windows.Forms.Button()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.txtIPMask = New System.Windows.Forms.TextBox()
        Me.txtGateway = New System.Windows.Forms.TextBox()
        Me.txtDNS = New System.Windows.Forms.TextBox()
        Me.txtSN = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.txtTCP, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUDP, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lbMac
        '
        Me.lbMac.Location = New System.Drawing.Point(23, 43)
        Me.lbMac.Name = "lbMac"
        Me.lbMac.Size = New System.Drawing.Size(108, 12)
        Me.lbMac.TabIndex = 0
        Me.lbMac.Text = "MAC地址："
        Me.lbMac.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtMAC
        '
        Me.txtMAC.Location = New System.Drawing.Point(137, 41)
        Me.txtMAC.Name = "txtMAC"
        Me.txtMAC.ReadOnly = True
        Me.txtMAC.Size = New System.Drawing.Size(265, 21)
        Me.txtMAC.TabIndex = 1
        '
        'lbAutoIP
        '
        Me.lbAutoIP.Location = New System.Drawing.Point(23, 80)
        Me.lbAutoIP.Name = "lbAutoIP"
        Me.lbAutoIP.Size = New System.Drawing.Size(108, 12)
        Me.lbAutoIP.TabIndex = 2
        Me.lbAutoIP.Text = "自动获取IP："
        Me.lbAutoIP.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkDHCP
        '
        Me.chkDHCP.AutoSize = True
        Me.chkDHCP.Location = New System.Drawing.Point(137, 80)
        Me.chkDHCP.Name = "chkDHCP"
        Me.chkDHCP.Size = New System.Drawing.Size(108, 16)
        Me.chkDHCP.TabIndex = 2
        Me.chkDHCP.Text = "IP地址自动获得"
        Me.chkDHCP.UseVisualStyleBackColor = True
        '
        'lblIP
        '
        Me.lblIP.Location = New System.Drawing.Point(23, 118)
        Me.lblIP.Name = "lblIP"
        Me.lblIP.Size = New System.Drawing.Size(108, 12)
        Me.lblIP.TabIndex = 4
        Me.lblIP.Text = "IP地址："
        Me.lblIP.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbMask
        '
        Me.lbMask.Location = New System.Drawing.Point(23, 155)
        Me.lbMask.Name = "lbMask"
        Me.lbMask.Size = New System.Drawing.Size(108, 12)
        Me.lbMask.TabIndex = 6
        Me.lbMask.Text = "子网掩码："
        Me.lbMask.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbGateway
        '
        Me.lbGateway.Location = New System.Drawing.Point(23, 192)
        Me.lbGateway.Name = "lbGateway"
        Me.lbGateway.Size = New System.Drawing.Size(108, 12)
        Me.lbGateway.TabIndex = 8
        Me.lbGateway.Text = "网关："
        Me.lbGateway.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(23, 229)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(108, 12)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "DNS："
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbTCPPort
        '
        Me.lbTCPPort.Location = New System.Drawing.Point(23, 266)
        Me.lbTCPPort.Name = "lbTCPPort"
        Me.lbTCPPort.Size = New System.Drawing.Size(108, 12)
        Me.lbTCPPort.TabIndex = 12
        Me.lbTCPPort.Text = "TCP端口号："
        Me.lbTCPPort.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtTCP
        '
        Me.txtTCP.Location = New System.Drawing.Point(137, 264)
        Me.txtTCP.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.txtTCP.Name = "txtTCP"
        Me.txtTCP.Size = New System.Drawing.Size(120, 21)
        Me.txtTCP.TabIndex = 7
        Me.txtTCP.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'txtUDP
        '
        Me.txtUDP.Location = New System.Drawing.Point(137, 301)
        Me.txtUDP.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.txtUDP.Name = "txtUDP"
        Me.txtUDP.Size = New System.Drawing.Size(120, 21)
        Me.txtUDP.TabIndex = 8
        Me.txtUDP.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lbUDPPort
        '
        Me.lbUDPPort.Location = New System.Drawing.Point(23, 303)
        Me.lbUDPPort.Name = "lbUDPPort"
        Me.lbUDPPort.Size = New System.Drawing.Size(108, 12)
        Me.lbUDPPort.TabIndex = 14
        Me.lbUDPPort.Text = "UDP端口号："
        Me.lbUDPPort.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'butSave
        '
        Me.butSave.Location = New System.Drawing.Point(123, 347)
        Me.butSave.Name = "butSave"
        Me.butSave.Size = New System.Drawing.Size(75, 23)
        Me.butSave.TabIndex = 9
        Me.butSave.Text = "保存"
        Me.butSave.UseVisualStyleBackColor = True
        '
        'butExit
        '
        Me.butExit.Location = New System.Drawing.Point(232, 347)
        Me.butExit.Name = "butExit"
        Me.butExit.Size = New System.Drawing.Size(75, 23)
        Me.butExit.TabIndex = 10
        Me.butExit.Text = "取消"
        Me.butExit.UseVisualStyleBackColor = True
        '
        'txtIP
        '
        Me.txtIP.Location = New System.Drawing.Point(137, 116)
        Me.txtIP.MaxLength = 15
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(265, 21)
        Me.txtIP.TabIndex = 3
        '
        'txtIPMask
        '
        Me.txtIPMask.Location = New System.Drawing.Point(137, 153)
        Me.txtIPMask.MaxLength = 15
        Me.txtIPMask.Name = "txtIPMask"
        Me.txtIPMask.Size = New System.Drawing.Size(265, 21)
        Me.txtIPMask.TabIndex = 4
        '
        'txtGateway
        '
        Me.txtGateway.Location = New System.Drawing.Point(137, 190)
        Me.txtGateway.MaxLength = 15
        Me.txtGateway.Name = "txtGateway"
        Me.txtGateway.Size = New System.Drawing.Size(265, 21)
        Me.txtGateway.TabIndex = 5
        '
        'txtDNS
        '
        Me.txtDNS.Location = New System.Drawing.Point(137, 227)
        Me.txtDNS.MaxLength = 15
        Me.txtDNS.Name = "txtDNS"
        Me.txtDNS.Size = New System.Drawing.Size(265, 21)
        Me.txtDNS.TabIndex = 6
        '
        'txtSN
        '
        Me.txtSN.Location = New System.Drawing.Point(137, 8)
        Me.txtSN.Name = "txtSN"
        Me.txtSN.ReadOnly = True
        Me.txtSN.Size = New System.Drawing.Size(265, 21)
        Me.txtSN.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(23, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(108, 12)
        Me.Label1.TabIndex = 22
        Me.Label1.Text = "SN："
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmIPSet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(431, 430)
        Me.Controls.Add(Me.txtSN)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtDNS)
        Me.Controls.Add(Me.txtGateway)
        Me.Controls.Add(Me.txtIPMask)
        Me.Controls.Add(Me.txtIP)
        Me.Controls.Add(Me.butExit)
        Me.Controls.Add(Me.butSave)
        Me.Controls.Add(Me.txtUDP)
        Me.Controls.Add(Me.lbUDPPort)
        Me.Controls.Add(Me.txtTCP)
        Me.Controls.Add(Me.lbTCPPort)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lbGateway)
        Me.Controls.Add(Me.lbMask)
        Me.Controls.Add(Me.lblIP)
        Me.Controls.Add(Me.chkDHCP)
        Me.Controls.Add(Me.lbAutoIP)
        Me.Controls.Add(Me.txtMAC)
        Me.Controls.Add(Me.lbMac)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmIPSet"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "IP设置"
        CType(Me.txtTCP, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUDP, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lbMac As System.Windows.Forms.Label
    Friend WithEvents txtMAC As System.Windows.Forms.TextBox
    Friend WithEvents lbAutoIP As System.Windows.Forms.Label
    Friend WithEvents chkDHCP As System.Windows.Forms.CheckBox
    Friend WithEvents lblIP As System.Windows.Forms.Label
    Friend WithEvents lbMask As System.Windows.Forms.Label
    Friend WithEvents lbGateway As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lbTCPPort As System.Windows.Forms.Label
    Friend WithEvents txtTCP As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtUDP As System.Windows.Forms.NumericUpDown
    Friend WithEvents lbUDPPort As System.Windows.Forms.Label
    Friend WithEvents butSave As System.Windows.Forms.Button
    Friend WithEvents butExit As System.Windows.Forms.Button
    Friend WithEvents txtIP As System.Windows.Forms.TextBox
    Friend WithEvents txtIPMask As System.Windows.Forms.TextBox
    Friend WithEvents txtGateway As System.Windows.Forms.TextBox
    Friend WithEvents txtDNS As System.Windows.Forms.TextBox
    Friend WithEvents txtSN As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
