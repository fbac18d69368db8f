Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Windows.Forms
Imports AutoSetIP
Imports AutoUpdaterDotNET
Imports Xunit

''' <summary>
''' Runs frmMain with no devices: labels, language switching, saved settings, input checks and the
''' update prompt.
''' </summary>
Public Class MainFormTests
    <Fact>
    Public Sub StartShowsTheChineseWindowWithTheModelTableLoaded()
        WithMain(Sub(oMain)
            Assert.Equal("门禁设备云服务器参数设置工具 Ver1.0", oMain.Text)
            Assert.Equal("开始", oMain.butBegin.Text)
            Assert.Equal("版本", oMain.lvwDoor.Columns(1).Text)
            Assert.Equal("127.0.0.1", oMain.cmbIP.Text)
            ' The shared model table is read through the class, which confirms it was loaded when
            ' the window opened.
            Assert.True(frmMain.SNDetailTable("FAC10000").IsFace)
            Assert.True(frmMain.SNDetailTable("DRB40000").IsDoor)
        End Sub)
    End Sub

    <Fact>
    Public Sub ChoosingEnglishRelabelsTheWindow()
        WithMain(Sub(oMain)
            oMain.Cmb_Language.SelectedItem = "English"
            Assert.Equal("Access Control Cloud Server Setup Tool Ver1.0", oMain.Text)
            Assert.Equal("Begin", oMain.butBegin.Text)
            Assert.Equal("Cloud server", oMain.gbServer.Text)
            Assert.Equal("Result", oMain.lvwDoor.Columns(4).Text)
        End Sub)
    End Sub

    <Fact>
    Public Sub ClosingKeepsTheSettingsForTheNextStart()
        ' Uses OnUIThread directly because two windows are opened one after the other.
        OnUIThread(Sub()
            Dim oMain As frmMain = OpenMain()
            oMain.txtAddr.Text = "localhost"
            oMain.txtUDPPort.Text = "8102"
            oMain.txtLocalPort.Text = "8899"
            oMain.Cmb_Language.SelectedItem = "English"
            oMain.Close()
            ' Closing writes setting.xml back, and the broadcast address keeps its value.
            Assert.Equal("127.0.0.1", XElement.Load(SettingFile).Element("Value").Element("BroadcastIP").Value)

            ' ShowMain is used here, not OpenMain, because OpenMain would overwrite the
            ' setting.xml just saved.
            oMain = ShowMain()
            Try
                Assert.Equal("localhost", oMain.txtAddr.Text)
                Assert.Equal("8102", oMain.txtUDPPort.Text)
                Assert.Equal("8899", oMain.txtLocalPort.Text)
                Assert.Equal("127.0.0.1", oMain.cmbIP.Text)
                Assert.Equal("English", oMain.Cmb_Language.Text)
                Assert.Equal("Begin", oMain.butBegin.Text)
            Finally
                oMain.Close()
            End Try
        End Sub)
    End Sub

    <Fact>
    Public Sub BeginRefusesABadPortOrServerNameWithAMessage()
        WithMain(Sub(oMain)
            Dim nMessages As Integer = 0
            Using oDialogs As New Dialogs
                ' One message is expected for each of the three bad inputs below.
                For i As Integer = 1 To 3
                    oDialogs.Add("MessageBoxForm", Sub(f)
                                                       nMessages += 1
                                                       f.Close()
                                                   End Sub)
                Next
                ' A non-numeric port is refused.
                oMain.TxtPort.Text = "abc"
                oMain.butBegin.PerformClick()
                ' The port 65531 is also expected to be refused.
                oMain.TxtPort.Text = "65531"
                oMain.butBegin.PerformClick()
                oMain.TxtPort.Text = "9000"
                ' Names under .invalid never resolve, so looking up the server name fails.
                oMain.txtAddr.Text = "no-such-host.invalid"
                oMain.butBegin.PerformClick()
                Assert.True(WaitUntil(AddressOf oDialogs.Done, 10))
            End Using
            Assert.Equal(3, nMessages)
            ' No server IP is filled in after any refusal, and Begin stays usable.
            Assert.Equal("", oMain.txtServerIP.Text)
            Assert.True(oMain.butBegin.Enabled)
        End Sub, "<ServerIP>127.0.0.1</ServerIP>")
    End Sub

    <Fact>
    Public Sub TakingANewerUpdateClosesTheWindowBeforeBegin()
        OnUIThread(Sub()
            ' Port 0 lets the system choose a free port, which the proxy setting reads back below.
            Dim oServer As New TcpListener(IPAddress.Loopback, 0)
            oServer.Start()
            ' A self-signed certificate for the update server's host name, with its key.
            Dim oCert As New X509Certificate2("download.vendor.example.pfx", "")
            ' Serves one request on a background thread. Version 99.0 is meant to be newer than
            ' the running program.
            Task.Run(Sub() ServeUpdate(oServer, oCert, "<item><version>99.0</version><url>https://download.vendor.example/new.zip</url></item>"))
            Dim oProxy As IWebProxy = WebRequest.DefaultWebProxy
            ' Routing web requests through the listener as a proxy makes the https request arrive
            ' as a CONNECT tunnel.
            WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", CType(oServer.LocalEndpoint, IPEndPoint).Port)
            ' The test's certificate is trusted for its own host name alone.
            ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) e = SslPolicyErrors.RemoteCertificateChainErrors AndAlso c.GetCertHashString() = oCert.GetCertHashString()
            ' Every frmMain adds a handler to the updater's shared event; only this test's may answer.
            GetType(AutoUpdater).GetField("ApplicationExitEventEvent", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
            Try
                Using oDialogs As New Dialogs From {
                    {"MessageBoxForm", Sub(f) f.Controls.OfType(Of Button).Single(Function(b) b.Text = "Yes").PerformClick()}}
                    ' bWait is False because the window closes before Begin would ever be enabled.
                    Dim oMain As frmMain = OpenMain(bWait:=False)
                    Assert.True(WaitUntil(Function() oMain.IsDisposed, 20))
                    ' Begin is still disabled, which shows the window closed before any search
                    ' could start.
                    Assert.False(oMain.butBegin.Enabled)
                End Using
            Finally
                ' Restores the global networking settings so that later tests use normal
                ' validation and the original proxy.
                ServicePointManager.ServerCertificateValidationCallback = Nothing
                WebRequest.DefaultWebProxy = oProxy
                oServer.Stop()
            End Try
        End Sub)
    End Sub

    ''' <summary>Serves the update file as a web proxy does for an https address: a tunnel, then TLS.</summary>
    Private Shared Sub ServeUpdate(oServer As TcpListener, oCert As X509Certificate2, sBody As String)
        ' Accepts exactly one connection, so the update check is answered once.
        Using oClient As TcpClient = oServer.AcceptTcpClient()
            Dim oStream As NetworkStream = oClient.GetStream
            Dim oReader As New StreamReader(oStream)
            ' Anything other than a tunnel request to the update host on port 443 ends the
            ' connection unanswered.
            If Not oReader.ReadLine().StartsWith("CONNECT download.vendor.example:443 ") Then Return
            ' Skips the CONNECT request's headers, up to the blank line.
            Do While oReader.ReadLine() <> ""
            Loop
            ' The 200 reply opens the tunnel. From here on, the client speaks TLS over the same
            ' stream.
            Dim bData As Byte() = Encoding.UTF8.GetBytes("HTTP/1.0 200 OK" & vbCrLf & vbCrLf)
            oStream.Write(bData, 0, bData.Length)
            Using oTls As New SslStream(oStream)
                ' The server side of the handshake uses the test certificate. The client accepts
                ' it only through the validation callback.
                oTls.AuthenticateAsServer(oCert)
                oReader = New StreamReader(oTls)
                ' Skips the tunnelled GET request's headers.
                Do While oReader.ReadLine() <> ""
                Loop
                ' Content-Length uses the character count, which equals the byte count because the
                ' body is ASCII.
                bData = Encoding.UTF8.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: " & sBody.Length & vbCrLf & vbCrLf & sBody)
                oTls.Write(bData, 0, bData.Length)
            End Using
        End Using
    End Sub
End Class
