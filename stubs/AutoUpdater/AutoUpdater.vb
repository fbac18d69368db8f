' Replacement for the AutoUpdater.NET updater, which no package registry here serves. It reads the
' update file (<item><version/><url/></item>) and, where its version is newer than the running
' program's, asks the user; downloading and running the installer are not rebuilt.
Imports System.Net
Imports System.Windows.Forms

Public Class AutoUpdater
    ''' <summary>True: Start does all its work before it returns.</summary>
    Public Shared Synchronous As Boolean
    Public Shared AppTitle As String
    Public Shared ShowRemindLaterButton As Boolean
    Public Shared ShowSkipButton As Boolean

    ''' <summary>The user chose to update: the program is to exit.</summary>
    Public Shared Event ApplicationExitEvent()

    Public Shared Sub Start(sURL As String)
        ' The running program: the entry assembly, or the caller where a host runs it without one.
        Dim oRunning As Version = If(Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.GetCallingAssembly()).GetName().Version
        If Synchronous Then
            Check(sURL, oRunning)
        Else
            Task.Run(Sub() Check(sURL, oRunning))
        End If
    End Sub

    Private Shared Sub Check(sURL As String, oRunning As Version)
        Dim oItem As XElement
        Try
            Using oClient As New WebClient
                oItem = XElement.Parse(oClient.DownloadString(sURL))
            End Using
        Catch ex As Exception
            ' Offline or no update file: nothing to offer.
            Return
        End Try
        Dim oVersion As New Version(oItem.Element("version").Value)
        If oVersion <= oRunning Then Return
        Dim sText As String = String.Format("Version {0} is available at {1}. Update now?", oVersion, oItem.Element("url").Value)
        If MessageBox.Show(sText, AppTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            RaiseEvent ApplicationExitEvent()
        End If
    End Sub
End Class
