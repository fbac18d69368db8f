' Replacement for the DoNetDrive device SDK, which no package registry serves: the commands,
' parameters and results that AutoSetIP uses, each sent under its class name (see Core.vb).
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports DoNetDrive.Core.Command
Imports DoNetDrive.Core.Connector
Imports DoNetDrive.Protocol.OnlineAccess

Namespace Common
    ''' <summary>
    ''' Each command class only hands AbstractCommand its detail, its parameter and, where it reads
    ''' a value, the type its answer's data becomes. The wire name is the bare class name, so the
    ''' door and fingerprint ReadVersion classes both go out as ReadVersion. SearchControltor sets
    ''' mListens, so every answer raises the detail's CommandCompleteEvent and the search runs until
    ''' its waits run out. WriteControltorNetCode takes SearchControltor_Parameter, whose NetCode
    ''' field carries the value written. OnlineAccessCommandDetail holds what each send needs: the
    ''' connector detail, serial, password, Timeout and RestartCount.
    ''' </summary>
    Public Module Extensions
        <Extension()>
        Public Function IsHex(sText As String) As Boolean
            Return Not String.IsNullOrEmpty(sText) AndAlso sText.All(AddressOf Uri.IsHexDigit)
        End Function
    End Module
End Namespace

Namespace Protocol.OnlineAccess
    ''' <summary>The device a command goes to, through which connector, and how long it waits.</summary>
    Public Class OnlineAccessCommandDetail
        Public ReadOnly Connector As AbstractConnectorDetail
        Public ReadOnly SN As String
        Public Password As String
        ''' <summary>Milliseconds to wait for each answer.</summary>
        Public Timeout As Integer
        Public RestartCount As Integer
        Public UserData As Object

        Public Event CommandCompleteEvent As EventHandler(Of CommandEventArgs)

        Public Sub New(oConnector As AbstractConnectorDetail, sSN As String, sPassword As String)
            Connector = oConnector
            SN = sSN
            Password = sPassword
        End Sub

        Friend Sub RaiseCommandComplete(oCmd As AbstractCommand, oResult As Object)
            RaiseEvent CommandCompleteEvent(oCmd, New CommandEventArgs(Me, oResult))
        End Sub
    End Class
End Namespace

Namespace Protocol.Door.Door8800.Utility
    Public Class StringUtility
        Public Shared Function CheckIP(sIP As String) As Boolean
            Return sIP IsNot Nothing AndAlso Regex.IsMatch(sIP, "^((25[0-5]|2[0-4][0-9]|1?[0-9]?[0-9])\.){3}(25[0-5]|2[0-4][0-9]|1?[0-9]?[0-9])$")
        End Function
    End Class
End Namespace

Namespace Protocol.Door.Door8800.SystemParameter.TCPSetting
    Public Class TCPDetail
        Public mMAC As String
        Public mIP As String
        Public mIPMask As String
        Public mIPGateway As String
        Public mDNS As String
        Public mDNSBackup As String
        Public mProtocolType As Integer
        Public mTCPPort As Integer
        Public mUDPPort As Integer
        Public mServerPort As Integer
        Public mServerIP As String
        Public mAutoIP As Boolean
        Public mServerAddr As String
    End Class

    Public Class WriteTCPSetting_Parameter
        Public ReadOnly TCP As TCPDetail
        Public Property UDPBroadcast As Boolean

        Public Sub New(oTCP As TCPDetail)
            TCP = oTCP
        End Sub
    End Class

    Public Class WriteTCPSetting
        Inherits AbstractCommand

        Public Sub New(oDetail As OnlineAccessCommandDetail, oParameter As WriteTCPSetting_Parameter)
            MyBase.New(oDetail, oParameter)
        End Sub
    End Class
End Namespace

Namespace Protocol.Door.Door8800.SystemParameter.SearchControltor
    Public Class SearchControltor_Parameter
        Public ReadOnly NetCode As UShort
        Public Property UDPBroadcast As Boolean

        Public Sub New(nNetCode As UShort)
            NetCode = nNetCode
        End Sub
    End Class

    Public Class SearchControltor_Result
        Public SN As String
        Public TCP As TCPSetting.TCPDetail
    End Class

    ''' <summary>
    ''' Every device without the net code answers; each answer raises CommandCompleteEvent, and the
    ''' search ends with a timeout.
    ''' </summary>
    Public Class SearchControltor
        Inherits AbstractCommand

        Public Sub New(oDetail As OnlineAccessCommandDetail, oParameter As SearchControltor_Parameter)
            MyBase.New(oDetail, oParameter, GetType(SearchControltor_Result))
            mListens = True
        End Sub
    End Class

    ''' <summary>The device keeps the net code and answers no search with it.</summary>
    Public Class WriteControltorNetCode
        Inherits AbstractCommand

        Public Sub New(oDetail As OnlineAccessCommandDetail, oParameter As SearchControltor_Parameter)
            MyBase.New(oDetail, oParameter)
        End Sub
    End Class
End Namespace

Namespace Protocol.Door.Door8800.SystemParameter.ConnectPassword
    Public Class Password_Result
        Public Password As String
    End Class

    Public Class ReadConnectPassword
        Inherits AbstractCommand

        Public Sub New(oDetail As OnlineAccessCommandDetail)
            MyBase.New(oDetail, Nothing, GetType(Password_Result))
        End Sub
    End Class
End Namespace

Namespace Protocol.Door.Door8800.SystemParameter.Version
    Public Class ReadVersion_Result
        Public Version As Single
    End Class

    Public Class ReadVersion
        Inherits AbstractCommand

        Public Sub New(oDetail As OnlineAccessCommandDetail)
            MyBase.New(oDetail, Nothing, GetType(ReadVersion_Result))
        End Sub
    End Class
End Namespace

Namespace Protocol.Door.Door8800.SystemParameter.KeepAliveInterval
    Public Class WriteKeepAliveInterval_Parameter
        Public ReadOnly Interval As Integer

        Public Sub New(nInterval As Integer)
            Interval = nInterval
        End Sub
    End Class

    Public Class WriteKeepAliveInterval
        Inherits AbstractCommand

        Public Sub New(oDetail As OnlineAccessCommandDetail, oParameter As WriteKeepAliveInterval_Parameter)
            MyBase.New(oDetail, oParameter)
        End Sub
    End Class
End Namespace

Namespace Protocol.Fingerprint.SystemParameter.Version
    Public Class ReadVersion_Result
        Public Version As Single
    End Class

    Public Class ReadVersion
        Inherits AbstractCommand

        Public Sub New(oDetail As OnlineAccessCommandDetail)
            MyBase.New(oDetail, Nothing, GetType(ReadVersion_Result))
        End Sub
    End Class
End Namespace

Namespace Protocol.Fingerprint.SystemParameter
    Public Class WriteClientWorkMode_Parameter
        Public ReadOnly Mode As Integer

        Public Sub New(nMode As Integer)
            Mode = nMode
        End Sub
    End Class

    Public Class WriteClientWorkMode
        Inherits AbstractCommand

        Public Sub New(oDetail As OnlineAccessCommandDetail, oParameter As WriteClientWorkMode_Parameter)
            MyBase.New(oDetail, oParameter)
        End Sub
    End Class

    Public Class RequireRestart
        Inherits AbstractCommand

        Public Sub New(oDetail As OnlineAccessCommandDetail)
            MyBase.New(oDetail, Nothing)
        End Sub
    End Class
End Namespace
