' Replacement for the DoNetDrive device SDK, which no package registry serves: the allocator, the
' connectors and the command runner that AutoSetIP calls, over real UDP and TCP sockets. The wire
' format is this library's own: one JSON Packet per UDP datagram or per TCP line.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports DoNetDrive.Core.Command
Imports DoNetDrive.Core.Connector
Imports DoNetDrive.Core.Connector.UDP
Imports DoNetDrive.Protocol.OnlineAccess
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Core
    ''' <summary>
    ''' Keeps the open connectors, one for each detail, and hands each answer to the command waiting
    ''' for it.
    ''' </summary>
    Public Class ConnectorAllocator
        Implements IDisposable

        ''' <summary>
        ''' A command goes from AddCommandAsync to OpenConnector, which reuses the connector stored
        ''' under the detail's ToString text or else creates and opens one. RunCommandAsync then
        ''' registers the command under a fresh ID and sends the request up to RestartCount + 1
        ''' times, waiting Timeout milliseconds after each send. Every receive loop hands each
        ''' datagram or line to Dispatch, which finds the waiting command by the answer's ID;
        ''' StopWaiting in Finally makes later answers drop. UDP client connectors share the server
        ''' connector bound at their local address. A listening command ends in TimeoutException
        ''' unless an answer carries an error.
        ''' </summary>
        Private Shared mShared As ConnectorAllocator
        Private ReadOnly mConnectors As New Dictionary(Of String, AbstractConnector)
        Private ReadOnly mWaiting As New ConcurrentDictionary(Of Integer, AbstractCommand)
        Private mLastID As Integer

        Public Shared Function GetAllocator() As ConnectorAllocator
            If mShared Is Nothing Then mShared = New ConnectorAllocator
            Return mShared
        End Function

        Public Function GetConnector(oDetail As AbstractConnectorDetail) As INConnector
            Dim oConn As AbstractConnector = Nothing
            SyncLock mConnectors
                mConnectors.TryGetValue(oDetail.ToString, oConn)
            End SyncLock
            Return oConn
        End Function

        Public Function OpenConnector(oDetail As AbstractConnectorDetail) As INConnector
            SyncLock mConnectors
                Dim oConn As AbstractConnector = GetConnector(oDetail)
                If oConn Is Nothing Then
                    oConn = oDetail.CreateConnector(Me)
                    oConn.OpenForciblyConnect()
                    mConnectors.Add(oDetail.ToString, oConn)
                End If
                Return oConn
            End SyncLock
        End Function

        Public Function OpenConnectorAsync(oDetail As AbstractConnectorDetail) As Task(Of INConnector)
            Return Task.Run(Function() OpenConnector(oDetail))
        End Function

        Public Function AddCommandAsync(oCmd As AbstractCommand) As Task
            Return Task.Run(Function() OpenConnector(oCmd.CommandDetail.Connector).RunCommandAsync(oCmd))
        End Function

        Public Sub AddCommand(oCmd As AbstractCommand)
            AddCommandAsync(oCmd)
        End Sub

        Friend Function Wait(oCmd As AbstractCommand) As Integer
            Dim nID As Integer = Interlocked.Increment(mLastID)
            mWaiting(nID) = oCmd
            Return nID
        End Function

        Friend Sub StopWaiting(nID As Integer)
            mWaiting.TryRemove(nID, Nothing)
        End Sub

        Friend Sub Dispatch(sText As String)
            Dim oCmd As AbstractCommand = Nothing
            Dim oAnswer As Packet = Packet.Parse(sText)
            If oAnswer IsNot Nothing AndAlso mWaiting.TryGetValue(oAnswer.ID, oCmd) Then oCmd.TakeAnswer(oAnswer)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock mConnectors
                For Each oConn In mConnectors.Values
                    oConn.Close()
                Next
                mConnectors.Clear()
            End SyncLock
            If mShared Is Me Then mShared = Nothing
        End Sub
    End Class
End Namespace

Namespace Core.Command
    ''' <summary>
    ''' One request or answer on the wire. An answer repeats its request's ID and carries either Data
    ''' or the device's Error.
    ''' </summary>
    Public Class Packet
        Public ID As Integer
        Public SN As String
        Public Password As String
        Public Cmd As String
        Public Data As JToken
        Public [Error] As String

        Public Overrides Function ToString() As String
            Return JsonConvert.SerializeObject(Me, Formatting.None)
        End Function

        ''' <summary>Nothing for text that is no packet.</summary>
        Public Shared Function Parse(sText As String) As Packet
            Try
                Return JsonConvert.DeserializeObject(Of Packet)(sText)
            Catch ex As JsonException
                Return Nothing
            End Try
        End Function
    End Class

    Public Class CommandEventArgs
        Inherits EventArgs

        Public ReadOnly CommandDetail As OnlineAccessCommandDetail
        Public ReadOnly Result As Object

        Public Sub New(oDetail As OnlineAccessCommandDetail, oResult As Object)
            CommandDetail = oDetail
            Result = oResult
        End Sub
    End Class

    ''' <summary>
    ''' A command is sent under its class name with its parameter as data; the data of the answer
    ''' becomes its result.
    ''' </summary>
    Public MustInherit Class AbstractCommand
        Public ReadOnly CommandDetail As OnlineAccessCommandDetail
        Private ReadOnly mParameter As Object
        Private ReadOnly mResultType As Type
        Private mResult As Object
        ''' <summary>A command that listens takes every answer until its time is up.</summary>
        Protected mListens As Boolean
        Friend ReadOnly Done As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

        Protected Sub New(oDetail As OnlineAccessCommandDetail, oParameter As Object, Optional oResultType As Type = Nothing)
            CommandDetail = oDetail
            mParameter = oParameter
            mResultType = oResultType
        End Sub

        Public Function getResult() As Object
            Return mResult
        End Function

        Friend Function GetRequest(nID As Integer) As Packet
            Return New Packet With {.ID = nID, .SN = CommandDetail.SN, .Password = CommandDetail.Password,
                .Cmd = Me.GetType.Name, .Data = If(mParameter Is Nothing, Nothing, JToken.FromObject(mParameter))}
        End Function

        Friend Sub TakeAnswer(oAnswer As Packet)
            If oAnswer.Error IsNot Nothing Then
                Done.TrySetException(New Exception(oAnswer.Error))
                Return
            End If
            If mResultType IsNot Nothing AndAlso oAnswer.Data IsNot Nothing Then mResult = oAnswer.Data.ToObject(mResultType)
            CommandDetail.RaiseCommandComplete(Me, mResult)
            If Not mListens Then Done.TrySetResult(True)
        End Sub
    End Class
End Namespace

Namespace Core.Connector
    Public Interface INConnector
        Sub OpenForciblyConnect()
        Function RunCommandAsync(oCmd As AbstractCommand) As Task
    End Interface

    ''' <summary>Where a connector goes; two details that print the same are one connector.</summary>
    Public MustInherit Class AbstractConnectorDetail
        Public ReadOnly Addr As String
        Public ReadOnly Port As Integer

        Protected Sub New(sAddr As String, nPort As Integer)
            Addr = sAddr
            Port = nPort
        End Sub

        Friend MustOverride Function CreateConnector(oAllocator As ConnectorAllocator) As AbstractConnector

        Public Overrides Function ToString() As String
            Return String.Format("{0} {1}:{2}", Me.GetType.Name, Addr, Port)
        End Function
    End Class

    Friend MustInherit Class AbstractConnector
        Implements INConnector

        Protected ReadOnly mAllocator As ConnectorAllocator

        Protected Sub New(oAllocator As ConnectorAllocator)
            mAllocator = oAllocator
        End Sub

        Friend MustOverride Function IsOpen() As Boolean
        Protected MustOverride Sub Open()
        Protected MustOverride Sub Send(sText As String)
        Friend MustOverride Sub Close()

        Public Sub OpenForciblyConnect() Implements INConnector.OpenForciblyConnect
            If Not IsOpen() Then Open()
        End Sub

        ''' <summary>
        ''' Sends the request and waits Timeout for its answer, sending again up to RestartCount times.
        ''' </summary>
        Public Async Function RunCommandAsync(oCmd As AbstractCommand) As Task Implements INConnector.RunCommandAsync
            Dim oDetail As OnlineAccessCommandDetail = oCmd.CommandDetail
            Dim nID As Integer = mAllocator.Wait(oCmd)
            Try
                Dim sRequest As String = oCmd.GetRequest(nID).ToString
                For i As Integer = 0 To oDetail.RestartCount
                    Send(sRequest)
                    If Await Task.WhenAny(oCmd.Done.Task, Task.Delay(oDetail.Timeout)) Is oCmd.Done.Task Then
                        Await oCmd.Done.Task
                        Return
                    End If
                Next
            Finally
                mAllocator.StopWaiting(nID)
            End Try
            Throw New TimeoutException("Timeout")
        End Function
    End Class
End Namespace

Namespace Core.Connector.UDP
    ''' <summary>A UDP socket bound at the local address, broadcast allowed.</summary>
    Public Class UDPServerDetail
        Inherits AbstractConnectorDetail

        Public Sub New(sLocalAddr As String, nLocalPort As Integer)
            MyBase.New(sLocalAddr, nLocalPort)
        End Sub

        Friend Overrides Function CreateConnector(oAllocator As ConnectorAllocator) As AbstractConnector
            Return New UDPServerConnector(oAllocator, Me)
        End Function
    End Class

    ''' <summary>Sends to Addr:Port through the socket bound at the local address.</summary>
    Public Class UDPClientDetail
        Inherits AbstractConnectorDetail

        Public ReadOnly LocalAddr As String
        Public ReadOnly LocalPort As Integer

        Public Sub New(sAddr As String, nPort As Integer, sLocalAddr As String, nLocalPort As Integer)
            MyBase.New(sAddr, nPort)
            LocalAddr = sLocalAddr
            LocalPort = nLocalPort
        End Sub

        Friend Overrides Function CreateConnector(oAllocator As ConnectorAllocator) As AbstractConnector
            Return New UDPClientConnector(oAllocator, Me)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0} from {1}:{2}", MyBase.ToString, LocalAddr, LocalPort)
        End Function
    End Class

    Friend Class UDPServerConnector
        Inherits AbstractConnector

        Private ReadOnly mDetail As UDPServerDetail
        Private mClient As UdpClient

        Public Sub New(oAllocator As ConnectorAllocator, oDetail As UDPServerDetail)
            MyBase.New(oAllocator)
            mDetail = oDetail
        End Sub

        Friend Overrides Function IsOpen() As Boolean
            Return mClient IsNot Nothing
        End Function

        Protected Overrides Sub Open()
            mClient = New UdpClient(New IPEndPoint(IPAddress.Parse(mDetail.Addr), mDetail.Port)) With {.EnableBroadcast = True}
            Receive(mClient)
        End Sub

        Private Async Sub Receive(oClient As UdpClient)
            Do While mClient Is oClient
                Try
                    Dim oResult As UdpReceiveResult = Await oClient.ReceiveAsync().ConfigureAwait(False)
                    mAllocator.Dispatch(Encoding.UTF8.GetString(oResult.Buffer))
                Catch ex As Exception
                    ' Close ends the loop; another socket error loses one datagram.
                End Try
            Loop
        End Sub

        Protected Overrides Sub Send(sText As String)
            Throw New InvalidOperationException("A UDP server detail has no remote address")
        End Sub

        Friend Sub SendTo(sText As String, oRemote As IPEndPoint)
            Dim bData As Byte() = Encoding.UTF8.GetBytes(sText)
            mClient.Send(bData, bData.Length, oRemote)
        End Sub

        Friend Overrides Sub Close()
            Dim oClient As UdpClient = mClient
            mClient = Nothing
            oClient?.Close()
        End Sub
    End Class

    Friend Class UDPClientConnector
        Inherits AbstractConnector

        Private ReadOnly mDetail As UDPClientDetail
        Private mServer As UDPServerConnector

        Public Sub New(oAllocator As ConnectorAllocator, oDetail As UDPClientDetail)
            MyBase.New(oAllocator)
            mDetail = oDetail
        End Sub

        Friend Overrides Function IsOpen() As Boolean
            Return mServer IsNot Nothing AndAlso mServer.IsOpen
        End Function

        Protected Overrides Sub Open()
            mServer = mAllocator.OpenConnector(New UDPServerDetail(mDetail.LocalAddr, mDetail.LocalPort))
            mServer.OpenForciblyConnect()
        End Sub

        Protected Overrides Sub Send(sText As String)
            mServer.SendTo(sText, New IPEndPoint(IPAddress.Parse(mDetail.Addr), mDetail.Port))
        End Sub

        Friend Overrides Sub Close()
            mServer = Nothing
        End Sub
    End Class
End Namespace

Namespace Core.Connector.TCPClient
    Public Class TCPClientDetail
        Inherits AbstractConnectorDetail

        Public Sub New(sAddr As String, nPort As Integer)
            MyBase.New(sAddr, nPort)
        End Sub

        Friend Overrides Function CreateConnector(oAllocator As ConnectorAllocator) As AbstractConnector
            Return New TCPClientConnector(oAllocator, Me)
        End Function
    End Class

    Friend Class TCPClientConnector
        Inherits AbstractConnector

        Private ReadOnly mDetail As TCPClientDetail
        Private mClient As Sockets.TcpClient
        Private mWriter As StreamWriter

        Public Sub New(oAllocator As ConnectorAllocator, oDetail As TCPClientDetail)
            MyBase.New(oAllocator)
            mDetail = oDetail
        End Sub

        Friend Overrides Function IsOpen() As Boolean
            Return mClient IsNot Nothing AndAlso mClient.Connected
        End Function

        Protected Overrides Sub Open()
            mClient = New Sockets.TcpClient()
            mClient.Connect(mDetail.Addr, mDetail.Port)
            mWriter = New StreamWriter(mClient.GetStream, New UTF8Encoding(False)) With {.AutoFlush = True}
            Receive(New StreamReader(mClient.GetStream, Encoding.UTF8))
        End Sub

        Private Async Sub Receive(oReader As StreamReader)
            Try
                Dim sLine As String = Await oReader.ReadLineAsync().ConfigureAwait(False)
                Do While sLine IsNot Nothing
                    mAllocator.Dispatch(sLine)
                    sLine = Await oReader.ReadLineAsync().ConfigureAwait(False)
                Loop
            Catch ex As Exception
                ' The connection was closed.
            End Try
        End Sub

        Protected Overrides Sub Send(sText As String)
            SyncLock mWriter
                mWriter.WriteLine(sText)
            End SyncLock
        End Sub

        Friend Overrides Sub Close()
            mClient.Close()
        End Sub
    End Class
End Namespace
