' Dialog that edits one controller's network settings. The caller must call SetTCP before showing
' the form, because Load reads every field of that object. SetSN supplies the read-only serial
' text. Load fills the controls, and Save validates them and writes them back into the same
' object. After closing, IsSave tells whether Save finished and GetTCP returns the object.
Imports DoNetDrive.Protocol.Door.Door8800.Utility
Imports DoNetDrive.Protocol.Door.Door8800
Public Class frmIPSet

    ''' <summary>
    ''' Set by SetTCP, read by Load, written by Save; a Nothing value makes Load throw.
    ''' </summary>
    Private DriveTCP As DoNetDrive.Protocol.Door.Door8800.SystemParameter.TCPSetting.TCPDetail

    Private mSN As String
    ''' <summary>
    ''' Reset to False on each Load and set to True only when all four addresses pass validation.
    ''' </summary>
    Private mSave As Boolean

    Public Sub SetSN(ByVal sn As String)
        mSN = sn
    End Sub

    Public Sub SetTCP(ByVal oTCP As DoNetDrive.Protocol.Door.Door8800.SystemParameter.TCPSetting.TCPDetail)
        DriveTCP = oTCP
    End Sub

    Public Function GetTCP() As DoNetDrive.Protocol.Door.Door8800.SystemParameter.TCPSetting.TCPDetail
        Return DriveTCP
    End Function

    Public Function IsSave() As Boolean
        Return mSave
    End Function

    Private Sub FrmIPSet_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadUILanguage()
        Me.txtSN.Text = mSN
        Me.txtMAC.Text = DriveTCP.mMAC
        Me.txtIP.Text = DriveTCP.mIP
        Me.txtIPMask.Text = DriveTCP.mIPMask
        Me.txtGateway.Text = DriveTCP.mIPGateway
        Me.txtDNS.Text = DriveTCP.mDNS
        Me.txtTCP.Value = DriveTCP.mTCPPort
        Me.txtUDP.Value = DriveTCP.mUDPPort

        Me.chkDHCP.Checked = DriveTCP.mAutoIP
        ' A stored port of zero shows a default in the box only; DriveTCP keeps zero unless the
        ' user saves.
        If DriveTCP.mTCPPort = 0 Then
            Me.txtTCP.Value = 8000
        End If
        If DriveTCP.mUDPPort = 0 Then
            Me.txtUDP.Value = 8101
        End If
        mSave = False
    End Sub

    Private Sub ButSave_Click(sender As Object, e As EventArgs) Handles butSave.Click
        Dim sIP As String = Me.txtIP.Text.Trim
        ' Checks run in order IP, mask, gateway, DNS, and each passing value is stored before the
        ' next is checked. At the first failure a message appears and the form stays open, with
        ' earlier values already assigned.
        If CheckIP(sIP) Then
            DriveTCP.mIP = sIP
            sIP = Me.txtIPMask.Text.Trim
            If CheckIP(sIP) Then
                DriveTCP.mIPMask = sIP
                sIP = Me.txtGateway.Text.Trim
                If CheckIP(sIP) Then
                    DriveTCP.mIPGateway = sIP
                    sIP = Me.txtDNS.Text.Trim
                    If CheckIP(sIP) Then
                        DriveTCP.mDNS = sIP
                        DriveTCP.mUDPPort = Me.txtUDP.Value
                        DriveTCP.mTCPPort = Me.txtTCP.Value

                        DriveTCP.mAutoIP = Me.chkDHCP.Checked
                        Try
                            ' Equal ports are separated by moving UDP up one, e.g. 8000 and 8000
                            ' become TCP 8000 and UDP 8001. If that throws, both ports fall back
                            ' to 8000 and 8101.
                            If DriveTCP.mUDPPort = DriveTCP.mTCPPort Then
                                DriveTCP.mUDPPort = DriveTCP.mTCPPort + 1
                            End If
                        Catch ex As Exception
                            DriveTCP.mUDPPort = 8101
                            DriveTCP.mTCPPort = 8000
                        End Try
                        mSave = True
                        Me.Close()
                    End If

                End If

            End If

        End If

    End Sub

    Private Function CheckIP(ByVal sIP As String) As Boolean
        If StringUtility.CheckIP(sIP) = False Then
            ' The localized template receives the rejected text as its argument.
            MsgBox(String.Format(GetLanguage("IPFormatError"), sIP), MsgBoxStyle.Critical, "错误")
            Return False
        End If
        Return True
    End Function

    Private Sub ButExit_Click(sender As Object, e As EventArgs) Handles butExit.Click
        Me.Close()
    End Sub

    Private Sub LoadUILanguage()
        Dim oVer As New Version(Application.ProductVersion)
        Me.Text = String.Format("{0} Ver{1}.{2}", GetLanguage("Title"), oVer.Major(), oVer.Minor())
        GetLanguage(lbMac)
        GetLanguage(lbAutoIP)
        GetLanguage(chkDHCP)
        GetLanguage(lblIP)
        GetLanguage(lbMask)
        GetLanguage(lbGateway)
        GetLanguage(lbTCPPort)
        GetLanguage(lbUDPPort)
        GetLanguage(butSave)
        GetLanguage(butExit)
    End Sub

    Private Function GetLanguage(ByVal sKey As String) As String
        Return ToolLanguage.GetLanguage(Me.Name, sKey)
    End Function
    ''' <summary>
    ''' Uses the control's Name as the lookup key, scoped by this form's Name.
    ''' </summary>
    Private Sub GetLanguage(ByVal ctr As Control)
        ctr.Text = ToolLanguage.GetLanguage(Me.Name, ctr.Name)
    End Sub
End Class
