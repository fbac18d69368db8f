Imports System.IO
Imports System.Net
Imports System.Net.Dns
Imports System.Net.Sockets
Imports System.Text
Imports AutoUpdaterDotNET
Imports DoNetDrive.Common
Imports DoNetDrive.Common.Extensions
Imports DoNetDrive.Core
Imports DoNetDrive.Core.Command
Imports DoNetDrive.Core.Connector
Imports DoNetDrive.Core.Connector.UDP
Imports DoNetDrive.Protocol
Imports DoNetDrive.Protocol.Door
Imports DoNetDrive.Protocol.Fingerprint
Imports DoNetDrive.Protocol.OnlineAccess
Imports DoNetDrive.Core.Connector.TCPClient
Imports DoNetDrive.Protocol.Door.Door8800.SystemParameter
Imports AutoSetIP.Language
Imports Newtonsoft.Json

''' <summary>
''' Searches the local network for access-control devices by UDP broadcast and configures each one
''' to report to a chosen server address and port. On load, the form reads saved settings, checks
''' for updates and opens the shared connector allocator. It then fills the local IPv4 list and
''' loads the serial-prefix model table. Begin validates the ports, resolves the server address and
''' broadcasts a search tagged with mSearchID. Each reply passes through
''' SearchCmd_CommandCompleteEvent to AddSearchDoor, which records the device in mSNList and list
''' rows. ConnectNext then runs the password, version, keep-alive and TCP-setting commands.
''' Double-clicking a row edits and rewrites one device's network settings.
''' </summary>
Public Class frmMain
	''' <summary>
	''' Set once the form is closing or the updater asks to exit; the search steps check it so no
	''' new work starts after that.
	''' </summary>
	Private mUnload As Boolean

	''' <summary>
	''' Random value from 1 to 65529, renewed on each search; it travels as the search parameter and
	''' as UserData, so completion events from an earlier search are ignored.
	''' </summary>
	Private mSearchID As Integer
	''' <summary>
	''' Keyed by full serial number; cleared at each Begin, filled by AddSearchDoor, and read by the
	''' double-click editor using the row's first-column text.
	''' </summary>
	Private mSNList As Dictionary(Of String, DeviceDetail)

	Private mServerIP As String
	Private mServerDomain As String
	Private mDoorServerPort As Integer
	Private mSettingFile As String
	Private mBroadcastIP As String
	Public Language As String

	''' <summary>
	''' Keyed by the first 8 characters of a serial number. AddSearchDoor checks this table before
	''' anything calls GetSNType, so only listed prefixes reach ConnectNext.
	''' </summary>
	Public Shared SNDetailTable As Dictionary(Of String, SNDetail)

	''' <summary>
	''' Per-device state passed through the connection steps and stored as UserData on its commands;
	''' Password starts as FFFFFFFF and is replaced by the one read from the device.
	''' </summary>
	Private Class DeviceDetail
		Public SN As String
		Public Password As String
		Public IP As Door8800.SystemParameter.TCPSetting.TCPDetail
		Public Item As ListViewItem
		Friend Ver As Single
		Friend UploadSoftwareStep As Integer

		Public Function IsUDPDrive_Face_FP() As Boolean
			Dim oType = GetSNType()
			Return oType.IsUDPDrive_Face_FP
		End Function

		Public Function GetSNType() As SNDetail
			' The serial must have at least 8 characters, and its prefix must be present in the
			' table, or this lookup throws.
			Dim sSNTag = SN.Substring(0, 8)
			Return SNDetailTable(sSNTag)
		End Function
	End Class


	''' <summary>
	''' Shape of each entry in the RetData.ProductModel array that ParseSNDetailJson maps to
	''' SNDetail.
	''' </summary>
	Public Class ServerDeviceModelDetail
		Public Property ModelID As Integer
		Public Property Code As Integer
		Public Property DoorCount As Integer
		Public Property IsReadDynamicFace As Boolean
		Public Property IsReadFingerprint As Boolean
		Public Property IsReadInfraredFace As Boolean
	End Class

	''' <summary>
	''' Rebuilds the table on each call. A non-empty download is parsed, then written to
	''' LocalModelType.Json in the current directory. Any exception or an empty response falls back
	''' to that cached file instead.
	''' </summary>
	Public Async Function LoadSNDetail() As Task
		SNDetailTable = New Dictionary(Of String, SNDetail)
		Dim sLocalFile As String = Path.Combine(IO.Directory.GetCurrentDirectory, "LocalModelType.Json")

		Dim sModelJson As String
		Try
			Using oHttpClient As New System.Net.Http.HttpClient
				sModelJson = Await oHttpClient.GetStringAsync("http://cloud.vendor.example:8910/WebAPI/Model/GetDeviceModel")
			End Using
			If Not String.IsNullOrEmpty(sModelJson) Then
				ParseSNDetailJson(sModelJson)
				File.WriteAllText(sLocalFile, sModelJson, Encoding.UTF8)
				Exit Function
			End If
		Catch ex As Exception

		End Try
		' With no download and no cached file the table stays empty, so every device found is
		' shown as unsupported.
		If File.Exists(sLocalFile) Then
			sModelJson = File.ReadAllText(sLocalFile, Encoding.UTF8)
		End If
		If Not String.IsNullOrEmpty(sModelJson) Then
			ParseSNDetailJson(sModelJson)
		End If
	End Function

	''' <summary>
	''' Each ProductType entry maps a prefix to an array whose index 6 is a model ID and index 2 a
	''' door count. For example, "ABCD1234" with 4 at index 2 and 17 at index 6 becomes a detail
	''' with Doors 4, taking Code and flags from model 17. Prefixes whose model ID is absent from
	''' ProductModel are skipped.
	''' </summary>
	Private Sub ParseSNDetailJson(sModelJson As String)
		Dim oRoot = JsonConvert.DeserializeObject(sModelJson)
		Dim oRetData As Linq.JObject = DirectCast(oRoot, Linq.JObject)("RetData")
		Dim oProductTypeDict = oRetData("ProductType").ToObject(Of Dictionary(Of String, List(Of Object)))()
		Dim oProductModelList = oRetData("ProductModel").ToObject(Of List(Of ServerDeviceModelDetail))()
		Dim oProductModelDict = oProductModelList.ToDictionary(Function(x) x.ModelID)
		For Each o In oProductTypeDict
			' The first entry for a prefix wins; later duplicates are skipped.
			If SNDetailTable.ContainsKey(o.Key) Then Continue For
			Dim nModelID As Integer = CInt(o.Value(6))
			If Not oProductModelDict.ContainsKey(nModelID) Then Continue For
			Dim oModel As ServerDeviceModelDetail = oProductModelDict(nModelID)

			Dim oNewDetail As New SNDetail
			oNewDetail.SN = o.Key
			oNewDetail.SNType = oModel.Code
			oNewDetail.IsReadFingerprint = oModel.IsReadFingerprint
			oNewDetail.IsReadInfraredFace = oModel.IsReadInfraredFace
			oNewDetail.IsReadDynamicFace = oModel.IsReadDynamicFace
			oNewDetail.Doors = CInt(o.Value(2))
			SNDetailTable.Add(o.Key, oNewDetail)
		Next
	End Sub

	''' <summary>
	''' Only non-empty saved values override the designer defaults. The saved LocalIP is selected
	''' only if it already appears in cmbIP, which is why Form1_Load runs this again after
	''' IniIPList.
	''' </summary>
	Private Sub LoadLocalSetting()
		mSettingFile = Path.Combine(Application.StartupPath, "setting.xml")
		Dim xml As New MyXML(mSettingFile)
		xml.SelectDocumentElement("Main")
		xml.SelectElement("Value")
		If xml.GetValue("ServerIP", String.Empty) <> String.Empty Then
			txtAddr.Text = xml.GetValue("ServerIP", "")
		End If
		If xml.GetValue("UDPPort", String.Empty) <> String.Empty Then
			txtUDPPort.Text = xml.GetValue("UDPPort", "")
		End If
		If xml.GetValue("LocalPort", String.Empty) <> String.Empty Then
			txtLocalPort.Text = xml.GetValue("LocalPort", "")
		End If
		If xml.GetValue("LocalIP", String.Empty) <> String.Empty Then
			Dim sLocalIP As String = xml.GetValue("LocalIP", "")
			For i As Integer = 0 To cmbIP.Items.Count - 1
				If sLocalIP = cmbIP.Items(i).ToString Then
					cmbIP.SelectedIndex = i
					Exit For
				End If
			Next
		End If
		mBroadcastIP = xml.GetValue("BroadcastIP", "255.255.255.255")
		Language = xml.GetValue("Language", "")
		' An empty or missing language falls back to Chinese.xml before IniLanguage rebuilds the
		' captions.
		If String.IsNullOrWhiteSpace(Language) Then
			Language = "Chinese.xml"
		End If
		Call IniLanguage()
	End Sub

	''' <summary>
	''' Clearing Allocator makes SearchCmd_CommandCompleteEvent drop any reply that arrives during
	''' or after shutdown.
	''' </summary>
	Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
		Allocator?.Dispose()
		Allocator = Nothing
		Dim xml As New MyXML(mSettingFile)
		xml.SelectDocumentElement("Main")
		xml.SelectElement("Value")
		xml.SetValue("ServerIP", txtAddr.Text)
		xml.SetValue("UDPPort", txtUDPPort.Text)
		xml.SetValue("LocalIP", cmbIP.Text)
		xml.SetValue("LocalPort", txtLocalPort.Text)
		xml.SetValue("Language", Language)
		xml.Save(mSettingFile)
		mUnload = True
	End Sub

	''' <summary>
	''' Form1_Load tests mUnload right after this call, so an exit raised by the updater stops the
	''' rest of startup. Any exception from the update check is ignored.
	''' </summary>
	Private Sub CheckAutoUpdate()
		Try
			AddHandler AutoUpdater.ApplicationExitEvent, AddressOf AutoUpdater_ApplicationExitEvent
			AutoUpdater.Synchronous = True
			AutoUpdater.AppTitle = GetLanguage("Title")
			AutoUpdater.ShowRemindLaterButton = False
			AutoUpdater.ShowSkipButton = False
			AutoUpdater.Start("https://download.vendor.example/ToolDownload/Update/AutoSetServerIP/update.xml")
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' The exit event may be raised off the UI thread, so closing is marshalled with Invoke.
	''' </summary>
	Private Sub AutoUpdater_ApplicationExitEvent()
		Invoke(Sub()
				   mUnload = True
				   Close()
			   End Sub)
	End Sub

	''' <summary>
	''' Accepts whole numbers from 1 to 65530 inclusive; "0", "65531" and "abc" all show the error
	''' and return False.
	''' </summary>
	Private Function CheckPortNum(sName As String, sValue As String) As Boolean
		Dim nPort As Integer = 0
		If Not Integer.TryParse(sValue, nPort) Then
			MsgBox(String.Format("{0} {1}", sName, GetLanguage("PortNumError")), MsgBoxStyle.Critical, GetLanguage("ErrorTip"))
			Return False
		End If

		If nPort < 1 Or nPort > 65530 Then
			MsgBox(String.Format("{0} {1}", sName, GetLanguage("PortNumError")), MsgBoxStyle.Critical, GetLanguage("ErrorTip"))
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' Runs on the connector's thread. Task.Run plus Invoke hands the result to AddSearchDoor on
	''' the UI thread without blocking this handler. The task that AddSearchDoor returns is not
	''' awaited.
	''' </summary>
	Private Sub SearchCmd_CommandCompleteEvent(sender As Object, e As CommandEventArgs)
		If Allocator Is Nothing Then Exit Sub
		If CInt(e.CommandDetail.UserData) <> mSearchID Then Exit Sub
		Dim sResult As Door8800.SystemParameter.SearchControltor.SearchControltor_Result = TryCast(e.Result, Door8800.SystemParameter.SearchControltor.SearchControltor_Result)
		Task.Run(Sub()
					 Invoke(Sub(rst1 As Door8800.SystemParameter.SearchControltor.SearchControltor_Result)
								AddSearchDoor(rst1)
							End Sub, sResult)
				 End Sub)

	End Sub

	''' <summary>
	''' Sends to the broadcast address and UDP port chosen at Begin; the device is picked out by SN
	''' and password. Allows 1 s per try and 5 restarts.
	''' </summary>
	Private Function GetBroadcastCommandDetail(oDetail As DeviceDetail) As OnlineAccessCommandDetail
		Dim oClientDetail As New UDPClientDetail(mBroadcastIP, mUDPPort, mLocalIP, mLocalPort)
		Dim oCmdDTL As New OnlineAccessCommandDetail(oClientDetail, oDetail.SN, oDetail.Password)
		oCmdDTL.Timeout = 1000
		oCmdDTL.RestartCount = 5
		oCmdDTL.UserData = oDetail
		Return oCmdDTL
	End Function

	''' <summary>
	''' Unicast UDP to the IP and UDP port the device reported, from the selected local IP and port.
	''' </summary>
	Private Function GetUDPCommandDetail(oDetail As DeviceDetail) As OnlineAccessCommandDetail
		Dim oClientDetail As New UDPClientDetail(oDetail.IP.mIP, oDetail.IP.mUDPPort, mLocalIP, mLocalPort)
		Dim oCmdDTL As New OnlineAccessCommandDetail(oClientDetail, oDetail.SN, oDetail.Password)
		oCmdDTL.Timeout = 1000
		oCmdDTL.RestartCount = 5
		oCmdDTL.UserData = oDetail
		Return oCmdDTL
	End Function
	''' <summary>
	''' TCP to the device's reported IP and TCP port, with the same 1 s timeout and 5 restarts.
	''' </summary>
	Private Function GetTCPCommandDetail(oDetail As DeviceDetail) As OnlineAccessCommandDetail
		Dim oClientDetail As New TCPClientDetail(oDetail.IP.mIP, oDetail.IP.mTCPPort)
		Dim oCmdDTL As New OnlineAccessCommandDetail(oClientDetail, oDetail.SN, oDetail.Password)
		oCmdDTL.Timeout = 1000
		oCmdDTL.RestartCount = 5
		oCmdDTL.UserData = oDetail
		Return oCmdDTL
	End Function

	''' <summary>
	''' Writes the Result column (index 4 in LoadUILanguage's layout). BeginInvoke lets worker
	''' threads post the change without waiting for the UI.
	''' </summary>
	Private Sub UpdateItem(oItem As ListViewItem, sText As String, oColor As System.Drawing.Color)
		If lvwDoor.InvokeRequired Then
			BeginInvoke(Sub()
							lvwDoor.BeginUpdate()
							oItem.SubItems(4).Text = sText
							oItem.ForeColor = oColor
							lvwDoor.EndUpdate()
						End Sub)
		Else
			lvwDoor.BeginUpdate()
			oItem.SubItems(4).Text = sText
			oItem.ForeColor = oColor
			lvwDoor.EndUpdate()
		End If
	End Sub

	''' <summary>
	''' Writes the Version column, index 1.
	''' </summary>
	Private Sub UpdateVerItem(oItem As ListViewItem, sText As String)
		If lvwDoor.InvokeRequired Then
			BeginInvoke(Sub()
							lvwDoor.BeginUpdate()
							oItem.SubItems(1).Text = sText
							lvwDoor.EndUpdate()
						End Sub)
		Else
			lvwDoor.BeginUpdate()
			oItem.SubItems(1).Text = sText
			lvwDoor.EndUpdate()
		End If
	End Sub

	''' <summary>
	''' Uses Invoke rather than BeginInvoke, so the row is in the list before the caller stores it
	''' and later updates target it.
	''' </summary>
	Private Sub AddItem(oItem As ListViewItem)
		If lvwDoor.InvokeRequired Then
			Invoke(Sub()
					   lvwDoor.BeginUpdate()
					   lvwDoor.Items.Add(oItem)
					   lvwDoor.EndUpdate()
				   End Sub)
		Else
			lvwDoor.BeginUpdate()
			lvwDoor.Items.Add(oItem)
			lvwDoor.EndUpdate()
		End If
	End Sub

	''' <summary>
	''' The Languages app setting is a comma-separated list of names without ".xml". Setting
	''' SelectedItem raises SelectedIndexChanged, which sets Language; IsFisrt keeps that first
	''' raise from loading the UI twice.
	''' </summary>
	Private Sub IniLanguage()
		Dim LaungrageList() As String = System.Configuration.ConfigurationManager.AppSettings.Get("Languages").Split(",")
		Cmb_Language.Items.Clear()
		Cmb_Language.Items.AddRange(LaungrageList)
		Cmb_Language.SelectedItem = Language.Replace(".xml", "")
		LoadUILanguage()
	End Sub

	Private Sub LoadUILanguage()
		ToolLanguage.LoadLanguage(Language)
		Dim oVer As New System.Version(Application.ProductVersion)
		Me.Text = String.Format("{0} Ver{1}.{2}", GetLanguage("Title"), oVer.Major, oVer.Minor)

		GetLanguage(lblTip)
		GetLanguage(gbServer)
		GetLanguage(gbSearch)

		GetLanguage(lbDomain)
		GetLanguage(lbDoor)
		GetLanguage(lbFace)
		GetLanguage(lbServerIP)
		GetLanguage(butBegin)
		GetLanguage(lbIP)
		GetLanguage(lbLocalPort)
		GetLanguage(lbUDPPort)
		GetLanguage(lbEditIP)

		With lvwDoor
			.BeginUpdate()
			.Columns.Clear()
			.Columns.Add(New ColumnHeader With {.Text = "SN", .Width = 110})
			.Columns.Add(New ColumnHeader With {.Text = GetLanguage("Version"), .Width = 55})
			.Columns.Add(New ColumnHeader With {.Text = "IP", .Width = 110})
			.Columns.Add(New ColumnHeader With {.Text = "MAC", .Width = 120})
			.Columns.Add(New ColumnHeader With {.Text = GetLanguage("Result"), .Width = 240})
			.EndUpdate()
		End With
	End Sub

	Private Function GetLanguage(sKey As String) As String
		Return ToolLanguage.GetLanguage(Me.Name, sKey)
	End Function

	''' <summary>
	''' Uses the control's Name as the key, scoped by this form's Name.
	''' </summary>
	Private Sub GetLanguage(ctr As Control)
		ctr.Text = ToolLanguage.GetLanguage(Me.Name, ctr.Name)
	End Sub

	Private IsFisrt As Boolean = True
	Private Sub Cmb_Language_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Cmb_Language.SelectedIndexChanged
		Language = Cmb_Language.Text & ".xml"
		If Not IsFisrt Then
			LoadUILanguage()
		End If
		IsFisrt = False
	End Sub

	''' <summary>
	''' Cancels every label edit so column 0 keeps the serial number used as the key into mSNList.
	''' </summary>
	Private Sub lvwDoor_AfterLabelEdit(sender As Object, e As LabelEditEventArgs) Handles lvwDoor.AfterLabelEdit
		e.CancelEdit = True
	End Sub

	Private rand = New Random
	''' <summary>
	''' Settings load first for language and ports, then the update check, allocator and IP list.
	''' Settings load again so the saved LocalIP can match the filled list. Begin stays disabled
	''' until the model table is loaded.
	''' </summary>
	Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
		Call LoadLocalSetting()
		mUnload = False
		mSearchID = rand.Next(1, 65530)
		mSNList = New Dictionary(Of String, DeviceDetail)
		butBegin.Enabled = False

		CheckAutoUpdate()
		If mUnload Then Exit Sub
		Await StartApp()
		LoadLocalSetting()
		Await LoadSNDetail()
		butBegin.Enabled = True
	End Sub

	Private Allocator As ConnectorAllocator
	Private Async Function StartApp() As Task
		If Allocator Is Nothing Then
			Allocator = ConnectorAllocator.GetAllocator
		End If
		Await IniIPList()
	End Function

	''' <summary>
	''' Validates all five ports and requires a local IP before anything is cleared. An IPv4 literal
	''' is used as is, other address families are rejected, and a host name is resolved through DNS.
	''' mIsSearching blocks double-click editing while the search command runs.
	''' </summary>
	Private Async Sub butBegin_Click(sender As Object, e As EventArgs) Handles butBegin.Click
		mSearchID = rand.Next(1, 65530)
		Dim sServerIP As String = txtAddr.Text
		Dim oServerIP As IPAddress = IPAddress.Any
		If Not CheckPortNum(GetLanguage("Port"), TxtPort.Text) Then Exit Sub
		If Not CheckPortNum(GetLanguage("FaceUDPPort"), txtFacePort.Text) Then Exit Sub
		If Not CheckPortNum(GetLanguage("FaceTCPPort"), txtFaceTCPPort.Text) Then Exit Sub
		If Not CheckPortNum(GetLanguage("LocalPort"), txtLocalPort.Text) Then Exit Sub
		If Not CheckPortNum(GetLanguage("UDPPort"), txtUDPPort.Text) Then Exit Sub
		Dim sLocalIP As String = cmbIP.Text
		If String.IsNullOrEmpty(sLocalIP) Then
			MsgBox(GetLanguage("请选择本地网卡"), MsgBoxStyle.Critical, GetLanguage("ErrorTip"))
			Exit Sub
		End If
		mLocalIP = sLocalIP

		' Integer.Parse cannot fail here because CheckPortNum already accepted each of these
		' texts.
		mUDPPort = Integer.Parse(txtUDPPort.Text)
		mFaceServerUDPPort = Integer.Parse(txtFacePort.Text)
		mFaceServerTCPPort = Integer.Parse(txtFaceTCPPort.Text)
		mLocalPort = Integer.Parse(txtLocalPort.Text)
		mDoorServerPort = Integer.Parse(TxtPort.Text)

		lvwDoor.Items.Clear()
		lvwDoor.Refresh()
		mSNList.Clear()
		butBegin.Enabled = False
		If IPAddress.TryParse(sServerIP, oServerIP) Then
			If oServerIP.AddressFamily <> AddressFamily.InterNetwork Then
				MsgBox(GetLanguage("IP错误"), MsgBoxStyle.Critical, GetLanguage("ErrorTip"))
				butBegin.Enabled = True
				Exit Sub
			Else
				mServerIP = oServerIP.ToString

				txtServerIP.Text = mServerIP
				mServerDomain = mServerIP
			End If
		Else
			Try
				Dim oIPList() = Await System.Net.Dns.GetHostAddressesAsync(sServerIP)
				' Takes the first resolved address whatever its family, and stores it in both
				' mServerIP and mServerDomain.
				mServerIP = oIPList(0).ToString
				mServerDomain = mServerIP
				txtServerIP.Text = mServerIP
			Catch ex As Exception
				MsgBox(GetLanguage("DNSHostError"), MsgBoxStyle.Critical, GetLanguage("ErrorTip"))
				butBegin.Enabled = True
				Exit Sub
			End Try
		End If

		Try
			mIsSearching = True
			Await BeginSearch()
		Catch ex As Exception
			' Exceptions whose message contains "Timeout" end the search without a message box;
			' any other failure is reported.
			If Not ex.Message.Contains("Timeout") Then
				MsgBox(GetLanguage("SearchError"), MsgBoxStyle.Critical, GetLanguage("ErrorTip"))
			End If
		End Try
		mIsSearching = False
		butBegin.Enabled = True
	End Sub

	Private Async Function IniIPList() As Task
		Dim oInfo As IPHostEntry = Await GetHostEntryAsync(GetHostName())

		cmbIP.Items.Clear()
		For Each oIP As IPAddress In oInfo.AddressList
			Dim sIP As String
			If oIP.AddressFamily = AddressFamily.InterNetwork Then
				sIP = oIP.ToString
				If sIP = "0.0.0.0" Then Continue For
				cmbIP.Items.Add(sIP)
			End If
		Next

		If cmbIP.Items.Count > 0 Then
			cmbIP.SelectedIndex = 0
		End If
	End Function

#Region " SearchNewDoor "
	Private mUDPPort As Integer
	Private mFaceServerUDPPort As Integer
	Private mFaceServerTCPPort As Integer
	Private mLocalPort As Integer
	Private mLocalIP As String
	Private mIsSearching As Boolean
	Private mSearchCount As Integer
	Private mSNSetOverCount As Integer

	''' <summary>
	''' Reuses or opens the UDP listener on the selected local IP and port; if it cannot be opened,
	''' the search stops with an error. The broadcast search carries mSearchID as a UShort (at most
	''' 65529, so it fits) and allows 2 s per try with 5 restarts. Each device reply raises
	''' SearchCmd_CommandCompleteEvent.
	''' </summary>
	Private Async Function BeginSearch() As Task
		If mUnload Then Exit Function
		Dim oLocalServerDetail As New DoNetDrive.Core.Connector.UDP.UDPServerDetail(mLocalIP, mLocalPort)
		Dim oServer As INConnector = Allocator.GetConnector(oLocalServerDetail)
		If oServer Is Nothing Then
			Try
				oServer = Await Allocator.OpenConnectorAsync(oLocalServerDetail)
			Catch ex As Exception
				MsgBox(GetLanguage("BindUDPError"), MsgBoxStyle.Critical, GetLanguage("ErrorTip"))
				Exit Function
			End Try
		End If
		oServer.OpenForciblyConnect()

		If mUnload Then Exit Function
		Dim oNoFPDeviceConnectDetail As New UDPClientDetail(mBroadcastIP, mUDPPort, mLocalIP, mLocalPort)

		Dim oCmdDTL As New OnlineAccessCommandDetail(oNoFPDeviceConnectDetail, "0000000000000000", "FFFFFFFF")
		oCmdDTL.Timeout = 2000
		oCmdDTL.RestartCount = 5
		oCmdDTL.UserData = mSearchID

		AddHandler oCmdDTL.CommandCompleteEvent, AddressOf SearchCmd_CommandCompleteEvent
		Dim oClient As INConnector = Allocator.GetConnector(oNoFPDeviceConnectDetail)
		If oClient Is Nothing Then oClient = Allocator.OpenConnector(oNoFPDeviceConnectDetail)
		Dim oSearchCMD As New Door8800.SystemParameter.SearchControltor.SearchControltor(oCmdDTL, New Door8800.SystemParameter.SearchControltor.SearchControltor_Parameter(CUShort(mSearchID)) With {
			.UDPBroadcast = True})
		Await oClient.RunCommandAsync(oSearchCMD)
	End Function

	''' <summary>
	''' For every reply, including repeats, queues WriteControltorNetCode by broadcast with the
	''' current search ID before the duplicate check. The serial is checked once outside the lock
	''' and again inside, so only one row and one configuration run start per device.
	''' </summary>
	Private Async Function AddSearchDoor(oRet As Door8800.SystemParameter.SearchControltor.SearchControltor_Result) As Task
		Dim oTCP As Door8800.SystemParameter.TCPSetting.TCPDetail = oRet.TCP
		Dim sSN = oRet.SN
		Dim sSNTag As String = sSN.Substring(0, 8)

		If mUnload Then Exit Function
		Dim oDoorDetail = New DeviceDetail
		oDoorDetail.IP = oRet.TCP
		oDoorDetail.SN = oRet.SN
		oDoorDetail.Password = "FFFFFFFF"
		Dim oCmdDetail = GetBroadcastCommandDetail(oDoorDetail)
		Dim oReadParam As New Door8800.SystemParameter.SearchControltor.SearchControltor_Parameter(CUShort(mSearchID)) With {
			.UDPBroadcast = True
		}
		Dim oCMD As New Door8800.SystemParameter.SearchControltor.WriteControltorNetCode(oCmdDetail, oReadParam)
		Allocator.AddCommand(oCMD)

		If mSNList.ContainsKey(sSN) Then Exit Function
		Dim sDoorType As SNDetail = Nothing
		SyncLock Me
			If mSNList.ContainsKey(sSN) Then Exit Function

			Dim oItem As New ListViewItem(sSN)
			oItem.SubItems.Add(New ListViewItem.ListViewSubItem(oItem, "-"))
			oItem.SubItems.Add(New ListViewItem.ListViewSubItem(oItem, oTCP.mIP))
			oItem.SubItems.Add(New ListViewItem.ListViewSubItem(oItem, oTCP.mMAC))
			' Unknown prefixes get a red "not supported" row and stop at the Nothing check below;
			' known ones go to UDP for IsUDPDrive_Face_FP types, TCP otherwise.
			If SNDetailTable.ContainsKey(sSNTag) Then
				oItem.SubItems.Add(New ListViewItem.ListViewSubItem(oItem, GetLanguage("正在设置参数")))
				sDoorType = SNDetailTable(sSNTag)
			Else
				oItem.SubItems.Add(New ListViewItem.ListViewSubItem(oItem, GetLanguage("设备不支持")))
				oItem.ForeColor = Color.Red
			End If
			AddItem(oItem)
			oDoorDetail.Item = oItem
			mSNList.Add(sSN, oDoorDetail)
		End SyncLock
		If sDoorType Is Nothing Then Exit Function
		If sDoorType.IsUDPDrive_Face_FP Then
			Await BeginUDPConnectDevice(oDoorDetail)
			Exit Function
		End If
		Await BeginTCPConnectDevice(oDoorDetail)
	End Function


	''' <summary>
	''' A failed TCP open marks the row failed and skips every configuration step.
	''' </summary>
	Private Async Function BeginTCPConnectDevice(oDetail As DeviceDetail) As Task
		Dim oCmdDTL = GetTCPCommandDetail(oDetail)
		Dim oClient As INConnector
		Try
			oClient = Await Allocator.OpenConnectorAsync(oCmdDTL.Connector)
		Catch ex As Exception
			UpdateItem(oDetail.Item, GetLanguage("连接失败"), Color.Red)
			Exit Function
		End Try
		Await ConnectNext(oDetail, oCmdDTL, oClient)
	End Function

	Private Async Function BeginUDPConnectDevice(oDetail As DeviceDetail) As Task
		Dim oCmdDTL = GetUDPCommandDetail(oDetail)
		Dim oClient As INConnector
		oClient = Allocator.GetConnector(oCmdDTL.Connector)
		If oClient Is Nothing Then oClient = Allocator.OpenConnector(oCmdDTL.Connector)
		Await ConnectNext(oDetail, oCmdDTL, oClient)
	End Function


	''' <summary>
	''' Steps run in a fixed order on one connection and one command detail. Any failure marks the
	''' row failed and stops the remaining steps.
	''' </summary>
	Private Async Function ConnectNext(oDetail As DeviceDetail, cmdDTL As OnlineAccessCommandDetail, oConn As INConnector) As Task
		Dim sDoorType As SNDetail = oDetail.GetSNType
		Try
			' Read with the default FFFFFFFF password; copying the result into cmdDTL makes every
			' later command use the device's real password.
			Dim oCMD As New Door8800.SystemParameter.ConnectPassword.ReadConnectPassword(cmdDTL)
			Await oConn.RunCommandAsync(oCMD)
			Dim oRet As Door8800.SystemParameter.ConnectPassword.Password_Result = TryCast(oCMD.getResult(), Door8800.SystemParameter.ConnectPassword.Password_Result)
			oDetail.Password = oRet.Password
			cmdDTL.Password = oDetail.Password
		Catch ex As Exception
			UpdateItem(oDetail.Item, GetLanguage("连接失败"), Color.Red)
			Exit Function
		End Try
		Try
			UpdateItem(oDetail.Item, GetLanguage("读取版本号"), Color.Magenta)
			' Door types read their version with the Door8800 command, all others with the
			' Fingerprint command.
			If sDoorType.IsDoor Then
				Dim oGetVerCMD As New Door8800.SystemParameter.Version.ReadVersion(cmdDTL)
				Await oConn.RunCommandAsync(oGetVerCMD)
				Dim oVerRET As Door8800.SystemParameter.Version.ReadVersion_Result = TryCast(oGetVerCMD.getResult(), Door8800.SystemParameter.Version.ReadVersion_Result)
				oDetail.Ver = oVerRET.Version
				UpdateVerItem(oDetail.Item, String.Format("{0:0.00}", oDetail.Ver))
			Else
				Dim oGetVerCMD As New Fingerprint.SystemParameter.Version.ReadVersion(cmdDTL)
				Await oConn.RunCommandAsync(oGetVerCMD)
				Dim oVerRET As Fingerprint.SystemParameter.Version.ReadVersion_Result = TryCast(oGetVerCMD.getResult(), Fingerprint.SystemParameter.Version.ReadVersion_Result)
				oDetail.Ver = oVerRET.Version

				UpdateVerItem(oDetail.Item, String.Format("{0:0.00}", oDetail.Ver))
			End If


			Dim oCMDKeepive As New Door8800.SystemParameter.KeepAliveInterval.WriteKeepAliveInterval(cmdDTL, New Door8800.SystemParameter.KeepAliveInterval.WriteKeepAliveInterval_Parameter(20))
			Await oConn.RunCommandAsync(oCMDKeepive)


			UpdateItem(oDetail.Item, GetLanguage("设置服务器IP"), Color.Magenta)

			' The longer timeout and retry count apply to the work-mode, TCP and restart commands
			' that follow on this same detail.
			cmdDTL.Timeout = 10000
			cmdDTL.RestartCount = 30

			' Only face devices above version 5 get work mode 2 and a 7 s pause, e.g. 5.10 does,
			' 4.90 does not.
			If sDoorType.IsFace And oDetail.Ver > 5 Then
				Dim oWorkModeParam As New Fingerprint.SystemParameter.WriteClientWorkMode_Parameter(2)

				Dim oCMD As New Fingerprint.SystemParameter.WriteClientWorkMode(cmdDTL, oWorkModeParam)
				Await oConn.RunCommandAsync(oCMD)

				Await Task.Delay(7000)

			End If

			' Builds the new setting from the device's current network fields with fixed DNS
			' values; a TCP port of 0 becomes 8000.
			Dim oTCPCurr As Door8800.SystemParameter.TCPSetting.TCPDetail = oDetail.IP
			Dim oTCP As New Door8800.SystemParameter.TCPSetting.TCPDetail
			oTCP.mMAC = oTCPCurr.mMAC
			oTCP.mIP = oTCPCurr.mIP
			oTCP.mIPGateway = oTCPCurr.mIPGateway
			oTCP.mIPMask = oTCPCurr.mIPMask
			oTCP.mDNS = "114.114.114.114"
			oTCP.mDNSBackup = "8.8.8.8"
			oTCP.mProtocolType = 1
			oTCP.mTCPPort = oTCPCurr.mTCPPort
			If oTCP.mTCPPort = 0 Then
				oTCP.mTCPPort = 8000
			End If

			oTCP.mUDPPort = oTCPCurr.mUDPPort
			' Door devices take the Port field, face devices the face TCP port, and all others the
			' face UDP port.
			If sDoorType.IsDoor Then
				oTCP.mServerPort = mDoorServerPort
			ElseIf sDoorType.IsFace Then
				oTCP.mServerPort = mFaceServerTCPPort
			Else
				oTCP.mServerPort = mFaceServerUDPPort
			End If

			' mServerIP holds the resolved address while mServerAddr takes the raw text, which may
			' be a domain name. UDPBroadcast False sends over this connection.
			oTCP.mServerIP = mServerIP
			oTCP.mAutoIP = oTCPCurr.mAutoIP
			oTCP.mServerAddr = txtAddr.Text
			Dim oParam As New Door8800.SystemParameter.TCPSetting.WriteTCPSetting_Parameter(oTCP) With {
				.UDPBroadcast = False
			}
			Dim oCMDTCP As New Door8800.SystemParameter.TCPSetting.WriteTCPSetting(cmdDTL, oParam)
			UpdateItem(oDetail.Item, GetLanguage("设置服务器端口号"), Color.Magenta)
			Await oConn.RunCommandAsync(oCMDTCP)
			' Stored so a later double-click edit starts from the values just written.
			oDetail.IP = oTCP

			Await Task.Delay(7000)

			Dim oRestartCMD As Fingerprint.SystemParameter.RequireRestart
			' The restart request goes only to face devices above version 6, e.g. 6.50 is skipped
			' and 7.00 is restarted.
			If sDoorType.IsFace And oDetail.Ver > 6 Then
				oRestartCMD = New Fingerprint.SystemParameter.RequireRestart(cmdDTL)

				UpdateItem(oDetail.Item, GetLanguage("通知设备重启"), Color.Magenta)
				Await oConn.RunCommandAsync(oRestartCMD)
			End If


			UpdateItem(oDetail.Item, GetLanguage("IOIniOver"), Color.Blue)


		Catch ex As Exception
			UpdateItem(oDetail.Item, GetLanguage("连接失败"), Color.Red)
		End Try

	End Function


#End Region

#Region " 参数设置 "
	''' <summary>
	''' Refused while a search runs; only the first selected row is edited, and nothing is written
	''' unless the dialog reports IsSave.
	''' </summary>
	Private Async Sub LvwDoor_DoubleClick(sender As Object, e As EventArgs) Handles lvwDoor.DoubleClick
		Dim oItems = lvwDoor.SelectedItems
		If oItems Is Nothing Then Exit Sub
		If mIsSearching Then
			MsgBox(GetLanguage("SearchingIP"), MsgBoxStyle.Information, GetLanguage("MessageBoxTip"))
			Exit Sub
		End If
		If oItems.Count = 0 Then Exit Sub
		Dim sSN As String = oItems(0).Text
		Dim oDevice As DeviceDetail = mSNList(sSN)
		Dim oTCP As Door8800.SystemParameter.TCPSetting.TCPDetail = oDevice.IP
		Dim oSetIP As New frmIPSet
		Dim bIsUpdate As Boolean = False
		oSetIP.SetSN(sSN)
		oSetIP.SetTCP(oTCP)
		oSetIP.ShowDialog()
		If oSetIP.IsSave Then
			bIsUpdate = True
			oTCP = oSetIP.GetTCP
		End If
		oSetIP = Nothing
		If bIsUpdate = False Then Exit Sub

Re:
		Try
			Await SetTCPPar(oDevice, oTCP)
			oDevice.IP = oTCP
		Catch ex As Exception
			' On PasswordError the user types a hex password, normalized to 8 characters: "12AB"
			' becomes "12ABFFFF", and longer input is cut to 8. The write is then retried through
			' Re. Blank input marks the row; non-hex input ends silently.
			If ex.Message.Contains("PasswordError") Then
				Dim sPassword As String = InputBox(GetLanguage("PasswordErrorTip"), GetLanguage("PromptTitle"))
				If String.IsNullOrWhiteSpace(sPassword) Then
					UpdateItem(oDevice.Item, String.Format("{0}", GetLanguage("PasswordError")), Color.Red)
					lvwDoor.Enabled = True
					Exit Sub
				End If
				If sPassword.IsHex Then
					If sPassword.Length > 8 Then
						sPassword = sPassword.Substring(0, 8)
					End If
					If sPassword.Length < 8 Then
						sPassword = sPassword & "".PadRight(8 - sPassword.Length, "F")
					End If
					oDevice.Password = sPassword
					GoTo Re
				End If
				Exit Sub
			End If
			UpdateItem(oDevice.Item, GetLanguage("连接失败"), Color.Red)
			Exit Sub
		End Try

	End Sub


	''' <summary>
	''' Builds the same fields as ConnectNext but queues the write through the allocator with
	''' UDPBroadcast True, addressed by SN and password. Its exceptions reach LvwDoor_DoubleClick,
	''' which handles PasswordError.
	''' </summary>
	Private Async Function SetTCPPar(oDetail As DeviceDetail, oTCP As Door8800.SystemParameter.TCPSetting.TCPDetail) As Task
		Dim oNoFPDeviceConnectDetail = GetBroadcastCommandDetail(oDetail)
		Dim oTCPSet As New Door8800.SystemParameter.TCPSetting.TCPDetail
		Dim oDoorType As SNDetail = oDetail.GetSNType
		oTCPSet.mMAC = oTCP.mMAC
		oTCPSet.mIP = oTCP.mIP
		oTCPSet.mIPGateway = oTCP.mIPGateway
		oTCPSet.mIPMask = oTCP.mIPMask
		oTCPSet.mDNS = "114.114.114.114"
		oTCPSet.mDNSBackup = "8.8.8.8"
		oTCPSet.mProtocolType = 1
		oTCPSet.mTCPPort = oTCP.mTCPPort

		If oTCPSet.mTCPPort = 0 Then
			oTCPSet.mTCPPort = 8000
		End If

		oTCPSet.mUDPPort = oTCP.mUDPPort
		If oDoorType.IsDoor Then
			oTCPSet.mServerPort = mDoorServerPort
		ElseIf oDoorType.IsFace Then
			oTCPSet.mServerPort = mFaceServerTCPPort
		Else
			oTCPSet.mServerPort = mFaceServerUDPPort
		End If

		oTCPSet.mServerIP = mServerIP
		oTCPSet.mAutoIP = oTCP.mAutoIP
		oTCPSet.mServerAddr = txtAddr.Text
		UpdateItem(oDetail.Item, GetLanguage("SettingTCP"), Color.Magenta)
		Dim oParam As New Door8800.SystemParameter.TCPSetting.WriteTCPSetting_Parameter(oTCPSet) With {
			.UDPBroadcast = True
		}
		Dim oCMDTCP As New Door8800.SystemParameter.TCPSetting.WriteTCPSetting(oNoFPDeviceConnectDetail, oParam)

		Await Allocator.AddCommandAsync(oCMDTCP)
		Dim oItem As ListViewItem = oDetail.Item

		' Runs after the await on the UI thread, so the row's IP and Result columns are set
		' directly rather than through UpdateItem.
		lvwDoor.BeginUpdate()
		oItem.SubItems(2).Text = oTCP.mIP
		oItem.SubItems(4).Text = GetLanguage("EditIPSuccess")
		oItem.ForeColor = Color.Blue
		lvwDoor.EndUpdate()

		lvwDoor.Enabled = True

	End Function


#End Region
End Class
