<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
		Me.lvwDoor = New System.Windows.Forms.ListView()
		Me.butBegin = New System.Windows.Forms.Button()
		Me.lbDomain = New System.Windows.Forms.Label()
		Me.txtAddr = New System.Windows.Forms.TextBox()
		Me.TxtPort = New System.Windows.Forms.TextBox()
		Me.lbDoor = New System.Windows.Forms.Label()
		Me.lbFace = New System.Windows.Forms.Label()
		Me.txtFacePort = New System.Windows.Forms.TextBox()
		Me.gbServer = New System.Windows.Forms.GroupBox()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.Label11 = New System.Windows.Forms.Label()
		Me.txtFaceTCPPort = New System.Windows.Forms.TextBox()
		Me.gbSearch = New System.Windows.Forms.GroupBox()
		Me.txtLocalPort = New System.Windows.Forms.TextBox()
		Me.lbLocalPort = New System.Windows.Forms.Label()
		Me.cmbIP = New System.Windows.Forms.ComboBox()
		Me.lbIP = New System.Windows.Forms.Label()
		Me.txtUDPPort = New System.Windows.Forms.TextBox()
		Me.lbUDPPort = New System.Windows.Forms.Label()
		Me.txtServerIP = New System.Windows.Forms.TextBox()
		Me.lbServerIP = New System.Windows.Forms.Label()
		Me.lblTip = New System.Windows.Forms.Label()
		Me.pnlUI = New System.Windows.Forms.Panel()
		Me.lbEditIP = New System.Windows.Forms.Label()
		Me.pnlDownloadUpdate = New System.Windows.Forms.Panel()
		Me.psDownloadBar = New System.Windows.Forms.ProgressBar()
		Me.Label9 = New System.Windows.Forms.Label()
		Me.Cmb_Language = New System.Windows.Forms.ComboBox()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.gbServer.SuspendLayout()
		Me.gbSearch.SuspendLayout()
		Me.pnlUI.SuspendLayout()
		Me.pnlDownloadUpdate.SuspendLayout()
		Me.SuspendLayout()
		'
		'lvwDoor
		'
		Me.lvwDoor.FullRowSelect = True
		Me.lvwDoor.HideSelection = False
		Me.lvwDoor.LabelEdit = True
		Me.lvwDoor.Location = New System.Drawing.Point(3, 138)
		Me.lvwDoor.MultiSelect = False
		Me.lvwDoor.Name = "lvwDoor"
		Me.lvwDoor.Size = New System.Drawing.Size(644, 433)
		Me.lvwDoor.TabIndex = 10
		Me.lvwDoor.UseCompatibleStateImageBehavior = False
		Me.lvwDoor.View = System.Windows.Forms.View.Details
		'
		'butBegin
		'
		Me.butBegin.Location = New System.Drawing.Point(307, 109)
		Me.butBegin.Name = "butBegin"
		Me.butBegin.Size = New System.Drawing.Size(121, 23)
		Me.butBegin.TabIndex = 0
		Me.butBegin.Text = "开始"
		Me.butBegin.UseVisualStyleBackColor = True
		'
		'lbDomain
		'
		Me.lbDomain.Location = New System.Drawing.Point(17, 23)
		Me.lbDomain.Name = "lbDomain"
		Me.lbDomain.Size = New System.Drawing.Size(88, 13)
		Me.lbDomain.TabIndex = 3
		Me.lbDomain.Text = "域名："
		Me.lbDomain.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'txtAddr
		'
		Me.txtAddr.Location = New System.Drawing.Point(113, 20)
		Me.txtAddr.Name = "txtAddr"
		Me.txtAddr.Size = New System.Drawing.Size(178, 21)
		Me.txtAddr.TabIndex = 1
		Me.txtAddr.Text = "cloud.vendor.example"
		'
		'TxtPort
		'
		Me.TxtPort.Location = New System.Drawing.Point(113, 47)
		Me.TxtPort.MaxLength = 5
		Me.TxtPort.Name = "TxtPort"
		Me.TxtPort.Size = New System.Drawing.Size(46, 21)
		Me.TxtPort.TabIndex = 2
		Me.TxtPort.Text = "9000"
		'
		'lbDoor
		'
		Me.lbDoor.Location = New System.Drawing.Point(15, 50)
		Me.lbDoor.Name = "lbDoor"
		Me.lbDoor.Size = New System.Drawing.Size(92, 18)
		Me.lbDoor.TabIndex = 7
		Me.lbDoor.Text = "门禁板："
		Me.lbDoor.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'lbFace
		'
		Me.lbFace.Location = New System.Drawing.Point(9, 79)
		Me.lbFace.Name = "lbFace"
		Me.lbFace.Size = New System.Drawing.Size(98, 13)
		Me.lbFace.TabIndex = 9
		Me.lbFace.Text = "指纹人脸机："
		Me.lbFace.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'txtFacePort
		'
		Me.txtFacePort.Location = New System.Drawing.Point(152, 75)
		Me.txtFacePort.MaxLength = 5
		Me.txtFacePort.Name = "txtFacePort"
		Me.txtFacePort.Size = New System.Drawing.Size(46, 21)
		Me.txtFacePort.TabIndex = 3
		Me.txtFacePort.Text = "9001"
		'
		'gbServer
		'
		Me.gbServer.Controls.Add(Me.Label2)
		Me.gbServer.Controls.Add(Me.Label11)
		Me.gbServer.Controls.Add(Me.txtFaceTCPPort)
		Me.gbServer.Controls.Add(Me.txtAddr)
		Me.gbServer.Controls.Add(Me.lbFace)
		Me.gbServer.Controls.Add(Me.lbDomain)
		Me.gbServer.Controls.Add(Me.txtFacePort)
		Me.gbServer.Controls.Add(Me.lbDoor)
		Me.gbServer.Controls.Add(Me.TxtPort)
		Me.gbServer.Location = New System.Drawing.Point(12, 3)
		Me.gbServer.Name = "gbServer"
		Me.gbServer.Size = New System.Drawing.Size(304, 100)
		Me.gbServer.TabIndex = 10
		Me.gbServer.TabStop = False
		Me.gbServer.Text = "云服务器"
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Location = New System.Drawing.Point(111, 79)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(35, 12)
		Me.Label2.TabIndex = 12
		Me.Label2.Text = "UDP："
		'
		'Label11
		'
		Me.Label11.AutoSize = True
		Me.Label11.Location = New System.Drawing.Point(204, 79)
		Me.Label11.Name = "Label11"
		Me.Label11.Size = New System.Drawing.Size(35, 12)
		Me.Label11.TabIndex = 11
		Me.Label11.Text = "TCP："
		'
		'txtFaceTCPPort
		'
		Me.txtFaceTCPPort.Location = New System.Drawing.Point(245, 75)
		Me.txtFaceTCPPort.MaxLength = 5
		Me.txtFaceTCPPort.Name = "txtFaceTCPPort"
		Me.txtFaceTCPPort.Size = New System.Drawing.Size(46, 21)
		Me.txtFaceTCPPort.TabIndex = 4
		Me.txtFaceTCPPort.Text = "9003"
		'
		'gbSearch
		'
		Me.gbSearch.Controls.Add(Me.txtLocalPort)
		Me.gbSearch.Controls.Add(Me.lbLocalPort)
		Me.gbSearch.Controls.Add(Me.cmbIP)
		Me.gbSearch.Controls.Add(Me.lbIP)
		Me.gbSearch.Controls.Add(Me.txtUDPPort)
		Me.gbSearch.Controls.Add(Me.lbUDPPort)
		Me.gbSearch.Location = New System.Drawing.Point(322, 3)
		Me.gbSearch.Name = "gbSearch"
		Me.gbSearch.Size = New System.Drawing.Size(305, 100)
		Me.gbSearch.TabIndex = 11
		Me.gbSearch.TabStop = False
		Me.gbSearch.Text = "搜索设置"
		'
		'txtLocalPort
		'
		Me.txtLocalPort.Location = New System.Drawing.Point(101, 71)
		Me.txtLocalPort.MaxLength = 5
		Me.txtLocalPort.Name = "txtLocalPort"
		Me.txtLocalPort.Size = New System.Drawing.Size(46, 21)
		Me.txtLocalPort.TabIndex = 6
		Me.txtLocalPort.Text = "8888"
		'
		'lbLocalPort
		'
		Me.lbLocalPort.Location = New System.Drawing.Point(18, 75)
		Me.lbLocalPort.Name = "lbLocalPort"
		Me.lbLocalPort.Size = New System.Drawing.Size(77, 12)
		Me.lbLocalPort.TabIndex = 7
		Me.lbLocalPort.Text = "本机端口号："
		Me.lbLocalPort.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'cmbIP
		'
		Me.cmbIP.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbIP.FormattingEnabled = True
		Me.cmbIP.Location = New System.Drawing.Point(101, 23)
		Me.cmbIP.Name = "cmbIP"
		Me.cmbIP.Size = New System.Drawing.Size(197, 20)
		Me.cmbIP.TabIndex = 5
		'
		'lbIP
		'
		Me.lbIP.Location = New System.Drawing.Point(6, 26)
		Me.lbIP.Name = "lbIP"
		Me.lbIP.Size = New System.Drawing.Size(89, 17)
		Me.lbIP.TabIndex = 5
		Me.lbIP.Text = "本机IP："
		Me.lbIP.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'txtUDPPort
		'
		Me.txtUDPPort.Location = New System.Drawing.Point(252, 71)
		Me.txtUDPPort.MaxLength = 5
		Me.txtUDPPort.Name = "txtUDPPort"
		Me.txtUDPPort.Size = New System.Drawing.Size(46, 21)
		Me.txtUDPPort.TabIndex = 7
		Me.txtUDPPort.Text = "8101"
		'
		'lbUDPPort
		'
		Me.lbUDPPort.Location = New System.Drawing.Point(170, 75)
		Me.lbUDPPort.Name = "lbUDPPort"
		Me.lbUDPPort.Size = New System.Drawing.Size(77, 12)
		Me.lbUDPPort.TabIndex = 3
		Me.lbUDPPort.Text = "设备端口号："
		Me.lbUDPPort.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'txtServerIP
		'
		Me.txtServerIP.Location = New System.Drawing.Point(125, 110)
		Me.txtServerIP.Name = "txtServerIP"
		Me.txtServerIP.ReadOnly = True
		Me.txtServerIP.Size = New System.Drawing.Size(161, 21)
		Me.txtServerIP.TabIndex = 9
		'
		'lbServerIP
		'
		Me.lbServerIP.Location = New System.Drawing.Point(23, 114)
		Me.lbServerIP.Name = "lbServerIP"
		Me.lbServerIP.Size = New System.Drawing.Size(96, 17)
		Me.lbServerIP.TabIndex = 12
		Me.lbServerIP.Text = "服务器IP："
		Me.lbServerIP.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'lblTip
		'
		Me.lblTip.ForeColor = System.Drawing.Color.Blue
		Me.lblTip.Location = New System.Drawing.Point(4, 574)
		Me.lblTip.Name = "lblTip"
		Me.lblTip.Size = New System.Drawing.Size(644, 45)
		Me.lblTip.TabIndex = 14
		Me.lblTip.Text = "设置成功后，设备5分钟内自动往服务器报到"
		Me.lblTip.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'pnlUI
		'
		Me.pnlUI.Controls.Add(Me.lbEditIP)
		Me.pnlUI.Controls.Add(Me.gbServer)
		Me.pnlUI.Controls.Add(Me.lblTip)
		Me.pnlUI.Controls.Add(Me.lvwDoor)
		Me.pnlUI.Controls.Add(Me.txtServerIP)
		Me.pnlUI.Controls.Add(Me.butBegin)
		Me.pnlUI.Controls.Add(Me.lbServerIP)
		Me.pnlUI.Controls.Add(Me.gbSearch)
		Me.pnlUI.Location = New System.Drawing.Point(0, 39)
		Me.pnlUI.Name = "pnlUI"
		Me.pnlUI.Size = New System.Drawing.Size(650, 628)
		Me.pnlUI.TabIndex = 15
		'
		'lbEditIP
		'
		Me.lbEditIP.ForeColor = System.Drawing.Color.Red
		Me.lbEditIP.Location = New System.Drawing.Point(452, 114)
		Me.lbEditIP.Name = "lbEditIP"
		Me.lbEditIP.Size = New System.Drawing.Size(186, 17)
		Me.lbEditIP.TabIndex = 15
		Me.lbEditIP.Text = "双击SN可修改设备IP地址"
		Me.lbEditIP.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'pnlDownloadUpdate
		'
		Me.pnlDownloadUpdate.Controls.Add(Me.psDownloadBar)
		Me.pnlDownloadUpdate.Controls.Add(Me.Label9)
		Me.pnlDownloadUpdate.Location = New System.Drawing.Point(656, 3)
		Me.pnlDownloadUpdate.Name = "pnlDownloadUpdate"
		Me.pnlDownloadUpdate.Size = New System.Drawing.Size(650, 628)
		Me.pnlDownloadUpdate.TabIndex = 16
		Me.pnlDownloadUpdate.Visible = False
		'
		'psDownloadBar
		'
		Me.psDownloadBar.Location = New System.Drawing.Point(25, 252)
		Me.psDownloadBar.Name = "psDownloadBar"
		Me.psDownloadBar.Size = New System.Drawing.Size(602, 23)
		Me.psDownloadBar.TabIndex = 16
		'
		'Label9
		'
		Me.Label9.ForeColor = System.Drawing.Color.Blue
		Me.Label9.Location = New System.Drawing.Point(23, 204)
		Me.Label9.Name = "Label9"
		Me.Label9.Size = New System.Drawing.Size(604, 45)
		Me.Label9.TabIndex = 15
		Me.Label9.Text = "正在下载更新包"
		Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'Cmb_Language
		'
		Me.Cmb_Language.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.Cmb_Language.FormattingEnabled = True
		Me.Cmb_Language.Location = New System.Drawing.Point(425, 11)
		Me.Cmb_Language.Name = "Cmb_Language"
		Me.Cmb_Language.Size = New System.Drawing.Size(197, 20)
		Me.Cmb_Language.TabIndex = 8
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(362, 15)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(59, 12)
		Me.Label1.TabIndex = 18
		Me.Label1.Text = "Language:"
		'
		'frmMain
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(651, 668)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.Cmb_Language)
		Me.Controls.Add(Me.pnlUI)
		Me.Controls.Add(Me.pnlDownloadUpdate)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmMain"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "门禁设备云服务器参数设置工具"
		Me.gbServer.ResumeLayout(False)
		Me.gbServer.PerformLayout()
		Me.gbSearch.ResumeLayout(False)
		Me.gbSearch.PerformLayout()
		Me.pnlUI.ResumeLayout(False)
		Me.pnlUI.PerformLayout()
		Me.pnlDownloadUpdate.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents lvwDoor As System.Windows.Forms.ListView
	Friend WithEvents butBegin As System.Windows.Forms.Button
	Friend WithEvents lbDomain As System.Windows.Forms.Label
	Friend WithEvents txtAddr As System.Windows.Forms.TextBox
	Friend WithEvents TxtPort As System.Windows.Forms.TextBox
	Friend WithEvents lbDoor As System.Windows.Forms.Label
	Friend WithEvents lbFace As System.Windows.Forms.Label
	Friend WithEvents txtFacePort As System.Windows.Forms.TextBox
	Friend WithEvents gbServer As System.Windows.Forms.GroupBox
	Friend WithEvents gbSearch As System.Windows.Forms.GroupBox
	Friend WithEvents txtUDPPort As System.Windows.Forms.TextBox
	Friend WithEvents lbUDPPort As System.Windows.Forms.Label
	Friend WithEvents cmbIP As System.Windows.Forms.ComboBox
	Friend WithEvents lbIP As System.Windows.Forms.Label
	Friend WithEvents txtServerIP As System.Windows.Forms.TextBox
	Friend WithEvents lbServerIP As System.Windows.Forms.Label
	Friend WithEvents txtLocalPort As System.Windows.Forms.TextBox
	Friend WithEvents lbLocalPort As System.Windows.Forms.Label
	Friend WithEvents lblTip As System.Windows.Forms.Label
	Friend WithEvents pnlUI As System.Windows.Forms.Panel
	Friend WithEvents pnlDownloadUpdate As System.Windows.Forms.Panel
	Friend WithEvents psDownloadBar As System.Windows.Forms.ProgressBar
	Friend WithEvents Label9 As System.Windows.Forms.Label
	Friend WithEvents lbEditIP As System.Windows.Forms.Label
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents Label11 As System.Windows.Forms.Label
	Friend WithEvents txtFaceTCPPort As System.Windows.Forms.TextBox
	Friend WithEvents Cmb_Language As System.Windows.Forms.ComboBox
	Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
