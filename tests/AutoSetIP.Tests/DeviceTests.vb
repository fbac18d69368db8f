Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports AutoSetIP
Imports DeviceStandIn
Imports Xunit

''' <summary>frmMain against the device stand-in on 127.0.0.1.</summary>
Public Class DeviceTests
    Private ReadOnly mDevices As New DeviceHost(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devices.json"))
    ''' <summary>
    ''' Set by AfterSearch so that Row, Status and DoubleClick can reach the open window.
    ''' </summary>
    Private mMain As frmMain

    <Fact>
    Public Sub BeginConfiguresEachSupportedDeviceForItsKind()
        AfterSearch(Sub()
            Dim oDoor As Device = mDevices.Devices(0), oFace As Device = mDevices.Devices(1), oFP As Device = mDevices.Devices(2)
            Assert.Equal({"127.0.0.1:9000", "127.0.0.1:9003", "127.0.0.1:9001"},
                         {oDoor, oFace, oFP}.Select(Function(o) o.TCP.mServerIP & ":" & o.TCP.mServerPort))
            ' The face device is expected to have its work mode set to 2 and to restart once. The
            ' fingerprint device's mode and restart count stay 0.
            Assert.Equal({2, 1}, {oFace.WorkMode, oFace.Restarts})
            Assert.Equal({0, 0}, {oFP.WorkMode, oFP.Restarts})
            Assert.Equal("设置完成", Status(oFace.SN))
            Assert.Equal("7.05", Row(oFace.SN).SubItems(1).Text)
            ' An unrecognised model ends as "设备不支持", and a device that does not answer ends as
            ' "连接失败".
            Assert.Equal("设备不支持", Status("XYZ0000000000004"))
            Assert.Equal("连接失败", Status("DRB4000000000005"))
            ' After the search, every device shares one NetCode.
            Assert.Single(mDevices.Devices.Select(Function(o) o.NetCode).Distinct)
        End Sub)
    End Sub

    <Fact>
    Public Sub SavingAnEditedIPSendsItToTheDeviceAfterABadAddressIsRefused()
        AfterSearch(Sub()
            Dim bKeptOpen As Boolean
            ' The steps run in order. First a gateway with an octet over 255 is saved, then the
            ' refusal message is closed, then the same frmIPSet is answered again with a valid
            ' address.
            Using oDialogs As New Dialogs From {
                {"frmIPSet", Sub(f) Save(f, "127.0.0.300")},
                {"MessageBoxForm", Sub(f) f.Close()},
                {"frmIPSet", Sub(f)
                                 Dim oSet As frmIPSet = f
                                 ' Records whether the refused save left the form open and
                                 ' unsaved.
                                 bKeptOpen = oSet.Visible AndAlso Not oSet.IsSave
                                 ' Copies the TCP port into the UDP port, so the UDP port read
                                 ' back later equals txtTCP's value.
                                 oSet.txtUDP.Value = oSet.txtTCP.Value
                                 Save(f, "127.0.0.200")
                             End Sub}}
                DoubleClick("DRB4000000000001")
                ' Done is checked without waiting. All three steps must therefore have run inside
                ' the double-click's own nested message loops.
                Assert.True(oDialogs.Done)
            End Using
            Assert.True(bKeptOpen)
            Assert.True(WaitUntil(Function() Status("DRB4000000000001") = "修改IP成功", 10))
            Assert.Equal("127.0.0.200", mDevices.Devices(0).TCP.mIPGateway)
            Assert.Equal(8001, mDevices.Devices(0).TCP.mUDPPort)
        End Sub)
    End Sub

    <Fact>
    Public Sub APasswordErrorAsksForThePasswordAndTriesAgain()
        AfterSearch(Sub()
            Using oDialogs As New Dialogs From {
                {"frmIPSet", Sub(f) Save(f, "127.0.0.254")},
                {"输入通讯密码", Sub(f)
                               ' The password dialog is matched by its title and has exactly one
                               ' TextBox. Its accept button submits the password.
                               f.Controls.OfType(Of TextBox).Single.Text = "1234567890"
                               f.AcceptButton.PerformClick()
                           End Sub}}
                DoubleClick("DRB4000000000005")
                ' The password dialog may open after DoubleClick returns, so this waits instead of
                ' checking once.
                Assert.True(WaitUntil(AddressOf oDialogs.Done, 10))
            End Using
            Assert.True(WaitUntil(Function() Status("DRB4000000000005") = "修改IP成功", 10))
            ' The fifth device, which first refused the password, ends with its server port set
            ' after the retry.
            Assert.Equal(9000, mDevices.Devices(4).TCP.mServerPort)
        End Sub)
    End Sub

    ''' <summary>
    ''' Starts the devices and the window, runs a search until every device is done, then the checks.
    ''' </summary>
    Private Sub AfterSearch(oChecks As Action)
        mDevices.Start("127.0.0.1", 8101, 8000)
        ' Finally stops the devices even when an assertion fails, so later tests can start them
        ' again.
        Try
            WithMain(Sub(oMain)
                mMain = oMain
                ' cmbIP comes from the LocalIP that OpenMain writes to setting.xml.
                Assert.Equal("127.0.0.1", mMain.cmbIP.Text)
                mMain.butBegin.PerformClick()
                Dim sEnds As String() = {"设置完成", "设备不支持", "连接失败"}
                ' The search counts as finished once Begin is enabled again, there are five rows,
                ' and every row's result column holds one of the three final statuses. The wait
                ' gives up after 60 seconds.
                Assert.True(WaitUntil(Function() mMain.butBegin.Enabled AndAlso mMain.lvwDoor.Items.Count = 5 AndAlso
                                          mMain.lvwDoor.Items.Cast(Of ListViewItem).All(Function(o) sEnds.Contains(o.SubItems(4).Text)), 60))
                oChecks()
            End Sub, "<ServerIP>127.0.0.1</ServerIP>")
        Finally
            mDevices.Stop()
        End Try
    End Sub

    ''' <summary>Devices are listed in the order their answers arrive.</summary>
    Private Function Row(sSN As String) As ListViewItem
        ' Single throws if no row has that serial, or if more than one does.
        Return mMain.lvwDoor.Items.Cast(Of ListViewItem).Single(Function(o) o.Text = sSN)
    End Function

    Private Function Status(sSN As String) As String
        Return Row(sSN).SubItems(4).Text
    End Function

    Private Sub DoubleClick(sSN As String)
        Row(sSN).Selected = True
        ' OnDoubleClick is protected, so it is called through reflection. The row is selected
        ' first, as a user's double-click would do.
        GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(mMain.lvwDoor, {EventArgs.Empty})
    End Sub

    Private Shared Sub Save(oForm As frmIPSet, sGateway As String)
        oForm.txtGateway.Text = sGateway
        oForm.butSave.PerformClick()
    End Sub
End Class
