Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports AutoSetIP
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs frmMain as the program does. The program reads its language files and setting.xml from
''' Application.StartupPath, which under the test host is the host's folder, and its model table from
''' the current folder, which is this one.
''' </summary>
Friend Module UI
    Public ReadOnly SettingFile As String = Path.Combine(Application.StartupPath, "setting.xml")
    Private ReadOnly mWork As New BlockingCollection(Of Action)
    Private mThread As Thread

    ''' <summary>
    ''' Runs a test on the one thread that holds every window: Mono's WinForms posts every await to the
    ''' thread that made the first synchronization context.
    ''' </summary>
    Public Sub OnUIThread(oTest As Action)
        SyncLock mWork
            If mThread Is Nothing Then
                mThread = New Thread(Sub()
                                         SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
                                         For Each oWork In mWork.GetConsumingEnumerable
                                             oWork()
                                         Next
                                     End Sub) With {.IsBackground = True}
                mThread.Start()
            End If
        End SyncLock
        Dim oError As Exception = Nothing
        Dim oDone As New ManualResetEventSlim
        mWork.Add(Sub()
                      Try
                          oTest()
                      Catch ex As Exception
                          oError = ex
                      End Try
                      oDone.Set()
                  End Sub)
        oDone.Wait()
        If oError IsNot Nothing Then ExceptionDispatchInfo.Capture(oError).Throw()
    End Sub

    ''' <summary>Opens frmMain on the UI thread, runs the checks on it, and closes it.</summary>
    Public Sub WithMain(oChecks As Action(Of frmMain), Optional sValues As String = "")
        OnUIThread(Sub()
            Dim oMain As frmMain = OpenMain(sValues)
            Try
                oChecks(oMain)
            Finally
                oMain.Close()
            End Try
        End Sub)
    End Sub

    ''' <summary>Opens frmMain with a setting.xml that points the broadcast and the local IP at this machine.</summary>
    Public Function OpenMain(Optional sValues As String = "", Optional bWait As Boolean = True) As frmMain
        Dim sHere As String = AppDomain.CurrentDomain.BaseDirectory
        Dim sLanguage As String = Path.Combine(Application.StartupPath, "Language")
        Directory.CreateDirectory(sLanguage)
        For Each sFile In Directory.GetFiles(Path.Combine(sHere, "Language"))
            File.Copy(sFile, Path.Combine(sLanguage, Path.GetFileName(sFile)), True)
        Next
        File.WriteAllText(SettingFile, "<Main><Value><LocalIP>127.0.0.1</LocalIP><BroadcastIP>127.0.0.1</BroadcastIP>" & sValues & "</Value></Main>")
        Directory.SetCurrentDirectory(sHere)
        Return ShowMain(bWait)
    End Function

    Public Function ShowMain(Optional bWait As Boolean = True) As frmMain
        Dim oMain As New frmMain
        oMain.Show()
        If bWait Then Assert.True(WaitUntil(Function() oMain.butBegin.Enabled, 30))
        Return oMain
    End Function

    ''' <summary>Runs the message loop until bDone, or False after nSeconds.</summary>
    Public Function WaitUntil(bDone As Func(Of Boolean), nSeconds As Integer) As Boolean
        Dim oEnd As Date = Now.AddSeconds(nSeconds)
        Do Until bDone()
            If Now > oEnd Then Return False
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return True
    End Function
End Module

''' <summary>
''' Answers the windows that open over the main one, in turn: on each tick the topmost open form goes
''' to the next step if its type name or title is the step's. The step runs after the tick, as a timer
''' does not tick again inside its own handler.
''' </summary>
Friend Class Dialogs
    Implements IEnumerable, IDisposable

    Private ReadOnly mSteps As New Queue(Of KeyValuePair(Of String, Action(Of Form)))
    Private WithEvents mTimer As New Windows.Forms.Timer With {.Interval = 200, .Enabled = True}

    Public Sub Add(sForm As String, oStep As Action(Of Form))
        mSteps.Enqueue(New KeyValuePair(Of String, Action(Of Form))(sForm, oStep))
    End Sub

    Public Function Done() As Boolean
        Return mSteps.Count = 0
    End Function

    Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        If Done() OrElse Application.OpenForms.Count = 0 Then Return
        Dim oTop As Form = Application.OpenForms(Application.OpenForms.Count - 1)
        If oTop.GetType.Name <> mSteps.Peek.Key AndAlso oTop.Text <> mSteps.Peek.Key Then Return
        oTop.BeginInvoke(mSteps.Dequeue().Value, oTop)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mSteps.GetEnumerator
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub
End Class
