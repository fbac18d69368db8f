' Stand-in for the access-control devices, which are not rebuilt: it plays the devices of a list on
' one address, answering the packets of the DoNetDrive replacement on UDP (searches, IP edits, face
' and fingerprint machines) and on TCP (door boards), and prints a line for each command it takes.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports DoNetDrive.Core.Command
Imports DoNetDrive.Protocol.Door.Door8800.SystemParameter.SearchControltor
Imports DoNetDrive.Protocol.Door.Door8800.SystemParameter.TCPSetting
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' DeviceHost reads the device records from a JSON list, and those records are its only state:
''' Answer reads and changes them under a lock on the list because the UDP loop and every TCP
''' connection call it concurrently. Start binds both sockets before the fire-and-forget receive
''' loops begin. Stop must set mStopped before closing the sockets, because the filtered catches
''' swallow the exception that ends a pending receive or accept only when that flag is set. A
''' request that does not parse, or that names an unknown serial, gets no answer. A wrong password
''' still gets one packet, which carries the error.
''' </summary>
Public Class Device
    Public SN As String
    Public Password As String
    Public Version As Single
    Public TCP As TCPDetail
    Public NetCode As Integer
    Public KeepAlive As Integer
    Public WorkMode As Integer
    Public Restarts As Integer
End Class

Public Class DeviceHost
    Public ReadOnly Devices As List(Of Device)
    Private mUDP As UdpClient
    Private mTCP As TcpListener
    Private mStopped As Boolean

    Public Sub New(sListFile As String)
        Devices = JsonConvert.DeserializeObject(Of List(Of Device))(File.ReadAllText(sListFile))
    End Sub

    Public Sub Start(sAddr As String, nUDPPort As Integer, nTCPPort As Integer)
        mUDP = New UdpClient(New IPEndPoint(IPAddress.Parse(sAddr), nUDPPort))
        mTCP = New TcpListener(IPAddress.Parse(sAddr), nTCPPort)
        mTCP.Start()
        ServeUDP()
        ServeTCP()
    End Sub

    Public Sub [Stop]()
        mStopped = True
        mUDP.Close()
        mTCP.Stop()
    End Sub

    Private Async Sub ServeUDP()
        Try
            Do
                Dim oResult As UdpReceiveResult = Await mUDP.ReceiveAsync().ConfigureAwait(False)
                For Each oAnswer In Answer(Encoding.UTF8.GetString(oResult.Buffer))
                    Dim bData As Byte() = Encoding.UTF8.GetBytes(oAnswer.ToString)
                    mUDP.Send(bData, bData.Length, oResult.RemoteEndPoint)
                Next
            Loop
        Catch ex As Exception When mStopped
            ' Stopped: Mono ends a pending receive or accept with an ObjectDisposedException or a SocketException.
        End Try
    End Sub

    Private Async Sub ServeTCP()
        Try
            Do
                Serve(Await mTCP.AcceptTcpClientAsync().ConfigureAwait(False))
            Loop
        Catch ex As Exception When mStopped
            ' Stopped.
        End Try
    End Sub

    Private Async Sub Serve(oClient As TcpClient)
        Using oClient
            Dim oReader As New StreamReader(oClient.GetStream, Encoding.UTF8)
            Dim oWriter As New StreamWriter(oClient.GetStream, New UTF8Encoding(False)) With {.AutoFlush = True}
            Try
                Dim sLine As String = Await oReader.ReadLineAsync().ConfigureAwait(False)
                Do While sLine IsNot Nothing
                    For Each oAnswer In Answer(sLine)
                        Await oWriter.WriteLineAsync(oAnswer.ToString).ConfigureAwait(False)
                    Next
                    sLine = Await oReader.ReadLineAsync().ConfigureAwait(False)
                Loop
            Catch ex As IOException
                ' The program closed the connection.
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The answers to one request: one from each device without the search's net code, else one from
    ''' the device the request names. Only the search, the net code write and the password read go
    ''' without the device's password.
    ''' </summary>
    Public Function Answer(sRequest As String) As List(Of Packet)
        Dim oAnswers As New List(Of Packet)
        Dim oRequest As Packet = Packet.Parse(sRequest)
        If oRequest Is Nothing Then Return oAnswers
        SyncLock Devices
            If oRequest.Cmd = "SearchControltor" Then
                Dim nNetCode As Integer = oRequest.Data.Value(Of Integer)("NetCode")
                For Each oDevice In Devices.Where(Function(d) d.NetCode <> nNetCode)
                    Dim oFound As New SearchControltor_Result With {.SN = oDevice.SN, .TCP = oDevice.TCP}
                    oAnswers.Add(New Packet With {.ID = oRequest.ID, .SN = oDevice.SN, .Cmd = oRequest.Cmd, .Data = JToken.FromObject(oFound)})
                Next
                Console.WriteLine("search with net code {0}: {1} devices answer", nNetCode, oAnswers.Count)
                Return oAnswers
            End If

            Dim oDev As Device = Devices.Find(Function(d) d.SN = oRequest.SN)
            If oDev Is Nothing Then Return oAnswers
            Dim oAnswer As New Packet With {.ID = oRequest.ID, .SN = oDev.SN, .Cmd = oRequest.Cmd}
            Dim sChange As String = ""
            If oRequest.Cmd <> "WriteControltorNetCode" AndAlso oRequest.Cmd <> "ReadConnectPassword" AndAlso oRequest.Password <> oDev.Password Then
                oAnswer.Error = "PasswordError"
            Else
                Select Case oRequest.Cmd
                    Case "WriteControltorNetCode"
                        oDev.NetCode = oRequest.Data.Value(Of Integer)("NetCode")
                        sChange = "net code " & oDev.NetCode
                    Case "ReadConnectPassword"
                        oAnswer.Data = New JObject(New JProperty("Password", oDev.Password))
                    Case "ReadVersion"
                        oAnswer.Data = New JObject(New JProperty("Version", oDev.Version))
                    Case "WriteKeepAliveInterval"
                        oDev.KeepAlive = oRequest.Data.Value(Of Integer)("Interval")
                        sChange = "keep-alive " & oDev.KeepAlive & " s"
                    Case "WriteClientWorkMode"
                        oDev.WorkMode = oRequest.Data.Value(Of Integer)("Mode")
                        sChange = "work mode " & oDev.WorkMode
                    Case "WriteTCPSetting"
                        oDev.TCP = oRequest.Data("TCP").ToObject(Of TCPDetail)()
                        With oDev.TCP
                            sChange = String.Format("IP {0} mask {1} gateway {2} DNS {3}/{4} TCP {5} UDP {6} server {7}:{8} ({9}) DHCP {10}",
                                .mIP, .mIPMask, .mIPGateway, .mDNS, .mDNSBackup, .mTCPPort, .mUDPPort, .mServerIP, .mServerPort, .mServerAddr, .mAutoIP)
                        End With
                    Case "RequireRestart"
                        oDev.Restarts += 1
                        sChange = "restarting"
                    Case Else
                        oAnswer.Error = "UnknownCommand"
                End Select
            End If
            Console.WriteLine("{0} {1} {2}", oDev.SN, oRequest.Cmd, If(oAnswer.Error, sChange))
            oAnswers.Add(oAnswer)
        End SyncLock
        Return oAnswers
    End Function
End Class

Module Program
    ''' <summary>Arguments: address (127.0.0.1), UDP port (8101), TCP port (8000).</summary>
    Sub Main(args As String())
        Dim sAddr As String = If(args.Length > 0, args(0), "127.0.0.1")
        Dim nUDPPort As Integer = If(args.Length > 1, CInt(args(1)), 8101)
        Dim nTCPPort As Integer = If(args.Length > 2, CInt(args(2)), 8000)
        Dim oHost As New DeviceHost(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devices.json"))
        oHost.Start(sAddr, nUDPPort, nTCPPort)
        Console.WriteLine("{0} devices on {1}: UDP {2}, TCP {3}", oHost.Devices.Count, sAddr, nUDPPort, nTCPPort)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
