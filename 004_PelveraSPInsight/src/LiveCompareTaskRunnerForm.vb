' Hosts the progress window for a live compare task, which mirrors each status update on screen,
' in the database and on a SignalR hub. On load it opens a SignalR hub connection, then runs the
' task on a dedicated STA worker thread while a stopwatch times it. The task runner raises status,
' cancel, history and exit events through its event source. The handlers copy each update into
' per-site labels and progress bars, add a site start row to the database the first time a job id
' appears, and forward the data to the hub. A timer tick sends the elapsed time and a
' remaining-time estimate to the hub. ConnectAsync must finish before TaskStart, because the tick
' and the event handlers call the hub proxy it creates.
Imports System
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Linq

Imports Pelvera.Windows.Application.Logging
Imports Pelvera.SPInsight.Core.ProcessManagement
Imports Pelvera.SPInsight.Core

Imports Microsoft.VisualBasic
Imports Microsoft.AspNet.SignalR.Client
Imports Pelvera.SPInsight.Core.Models.DataModels

Public Class LiveCompareTaskRunnerForm
    ''' <summary>
    ''' These delegate types let a call be passed to Me.Invoke so that it runs on the form's UI
    ''' thread. Only the enabled callback is invoked in this class.
    ''' </summary>
    Private Delegate Sub ExitCallback()
    Private Delegate Sub ProgressStyleCallback(ByVal style As ProgressBarStyle)
    Private Delegate Sub EnabledCallback(ByVal bEnabled As Boolean)
    ''' <summary>
    ''' Started in TaskStart right after the worker thread starts, and stopped by ShutDownServer.
    ''' ElapsedTimer_Tick reports only while it is running.
    ''' </summary>
    Private sw As New Stopwatch
    Private m_Connected As Boolean = False
    Dim HubProxy As IHubProxy
    Const ServerURI As String = "http://localhost:8080/signalr"
    Dim connection As HubConnection
    Dim watcher As New FileSystemWatcher()
    Private taskRunner As ITaskRunner
    ''' <summary>
    ''' Set only by TaskRunnerCanceled and never reset. Once it is set, every status update shows
    ''' the cancellation text instead of the site status.
    ''' </summary>
    Private m_bCanceled As Boolean = False
    ''' <summary>
    ''' The Handles clauses below bind to this field, so assigning it, in New or through
    ''' TaskRunnerEventSource, moves every handler to the new source.
    ''' </summary>
    Private WithEvents eventSource As TaskRunnerStatusUpdateEventSource
    ''' <summary>
    ''' Created with the form but started only by TaskStart. A Thread object can be started once, so
    ''' a second TaskStart throws and is logged there.
    ''' </summary>
    Private taskRunnerThread As New Threading.Thread(AddressOf CollectTask)
    Private exitCallbackHandler As New ExitCallback(AddressOf ShutDownServer)
    Private enabledCallbackHandler As New EnabledCallback(AddressOf TaskRunnerEnabled)


    ''' <summary>
    ''' Builds the task runner from the Launcher.TaskStarter settings and takes its event source so
    ''' the handlers attach. It then hooks Load, which connects to the hub and starts the task.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        taskRunner = New Core.ProcessManagement.TaskRunnerCore(Launcher.TaskStarter.TaskName, _
                                                                Launcher.TaskStarter.TaskType, _
                                                                Launcher.TaskStarter.UserAccount, _
                                                                Launcher.TaskStarter.Credentials, _
                                                                Launcher.TaskStarter.AuthenticationMode, _
                                                                False, Launcher.TaskStarter.ReportPrefixed, _
                                                                Launcher.TaskStarter.ReimportTaskSettingsPath)
        ' This assignment to the WithEvents field is what subscribes the Handles methods to this
        ' runner's events.
        eventSource = taskRunner.TaskRunnerEventSource
        Me.cmdEndTask.Focus()
        AddHandler Load, AddressOf LiveCompareTaskRunnerForm_Load

    End Sub

    ''' <summary>
    ''' Passing False for useDefaultUrl makes SignalR use ServerURI exactly as given. The response
    ''' handler is registered only after Start completes.
    ''' </summary>
    Public Async Function ConnectAsync() As Task
        connection = New HubConnection(ServerURI, False)
        HubProxy = connection.CreateHubProxy("MyHub")
        Await connection.Start()
        HubProxy.[On](Of String)("handleReponse", Sub(message) OnResponseReceived(message))
    End Function

    ''' <summary>
    ''' Writes each server message to the error log and returns no value.
    ''' </summary>
    Private Function OnResponseReceived(ByVal response As String) As Object
        ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareTaskRunnerForm", "OnResponseReceived", response)
    End Function

    ''' <summary>
    ''' Runs on the worker thread. The status starts as ByCancellation and keeps that value when
    ''' setup fails. The Finally block writes StatusRemarks to the log and records it in the task
    ''' history with True, whether RunTask ran, threw or was skipped.
    ''' </summary>
    Private Sub CollectTask()

        Dim strLogFilePath As String = String.Empty
        Dim status As RunTaskResult = RunTaskResult.ByCancellation

        Dim strcompareLogFilePath = Launcher.TaskStarter.TaskRunFolder
        strLogFilePath = Launcher.TaskStarter.TaskHistoryPath
        Try

            ' RunTask blocks this thread for the whole task, and its progress arrives meanwhile
            ' through the eventSource handlers.
            If OnBeginCollect() Then
                status = taskRunner.RunTask(Launcher.TaskStarter.TaskName, Launcher.TaskStarter.TaskAlreadyRunning)

                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", status.ToString)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", ex.Message)

        Finally
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", Launcher.TaskStarter.StatusRemarks)
            Launcher.TaskStarter.UpdateTaskHistory(Launcher.TaskStarter.StatusRemarks, True)
        End Try

    End Sub

    ''' <summary>
    ''' Stopping the stopwatch first makes any further timer tick skip its hub call before the
    ''' application exits.
    ''' </summary>
    Private Sub ShutDownServer()
        sw.Stop()
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Same shutdown as the parameterless overload, with an event-handler signature.
    ''' </summary>
    Private Sub ShutDownServer(ByVal sender As Object, ByVal e As EventArgs)
        sw.Stop()
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Target of enabledCallbackHandler. TaskRunnerCanceled reaches it through Me.Invoke, passing
    ''' the preempted flag.
    ''' </summary>
    Private Sub TaskRunnerEnabled(ByVal bEnabled As Boolean)

    End Sub

    Private Sub TaskRunnerProgessStyle(ByVal style As ProgressBarStyle)

    End Sub

    ''' <summary>
    ''' Acts only while the stopwatch runs. The elapsed time is shown as days.hours:minutes:seconds,
    ''' so 1 day 2 h 3 min 4 s becomes "01.02:03:04". That string and the remaining-time estimate
    ''' are sent to the hub. Any exception, such as a failed hub call, is dropped, so the next tick
    ''' simply tries again.
    ''' </summary>
    Private Sub ElapsedTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ElapsedTimer.Tick

        Dim elapsedTime As String
        Dim ts As TimeSpan
        Dim tsstring As String
        Try
            If sw.IsRunning Then
                ts = sw.Elapsed
                ' TimeElapsed also sets TimeLabel, so the label is written twice per tick with the
                ' same text.
                elapsedTime = TimeElapsed(ts)
                tsstring = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", ts.Days, ts.Hours, ts.Minutes, ts.Seconds)
                TimeLabel.Text = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", ts.Days, ts.Hours, ts.Minutes, ts.Seconds)
                HubProxy.Invoke("CompareTaskRunnerRunTime", Launcher.TaskStarter.TaskName, Launcher.TaskStarter.TaskType, tsstring.ToString, elapsedTime)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns a readable estimate of the remaining time, based on OverAllProgressBar. For 120 s
    ''' elapsed at 40 of 100, the estimate is 180 s, which is 3 min 0 s. That skips the
    ''' minutes-and-seconds case and gives "About 3 minutes " with a trailing space.
    ''' </summary>
    Private Function TimeElapsed(ByVal ts As TimeSpan) As String
        Dim elapsedTime As String = String.Empty
        Try
            Dim tsstring As String = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", ts.Days, ts.Hours, ts.Minutes, ts.Seconds)
            TimeLabel.Text = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", ts.Days, ts.Hours, ts.Minutes, ts.Seconds)

            ' Projects the remaining time from the rate so far. For example, 120 s elapsed at 40
            ' of 100 gives 120 / 40 * 60 = 180 s. At a value of 0 no estimate is made and the
            ' result stays empty.
            If OverAllProgressBar.Value = 0 Then
                Return elapsedTime
            End If
            ' The Double result is converted to whole seconds by VB's implicit rounding before it
            ' becomes a TimeSpan.
            Dim remainingSeconds As Integer = (ts.TotalSeconds / OverAllProgressBar.Value) * (OverAllProgressBar.Maximum - OverAllProgressBar.Value)

            Dim newTs As TimeSpan = TimeSpan.FromSeconds(remainingSeconds)

            ' This fallback text survives only when no case below matches, that is, when the
            ' remaining time rounds to zero. It then reads "00:00:00:00".
            elapsedTime = String.Format("{0:D2}:{1:D2}:{2:D2}:{3:D2}", newTs.Hours, newTs.Minutes, newTs.Seconds, newTs.Milliseconds)

            ' Days are folded into hours and the minutes are dropped. A remainder of 1 day 2 h 30
            ' min gives "About 26 hours".
            If (newTs.Days > 0 Or newTs.Hours > 0) Then
                elapsedTime = String.Format("About {0}", CalculateHours(newTs.Days * 24 + newTs.Hours))
                Exit Try
            End If

            ' Both parts must be non-zero. A remainder of 2 min 5 s gives "About 2 minutes and 5
            ' seconds".
            If (newTs.Minutes > 0 And newTs.Seconds > 0) Then
                elapsedTime = String.Format("About {0} and {1}", CalculateMinutes(newTs.Minutes), CalculateSeconds(newTs.Seconds))
                Exit Try
            End If

            ' Reached when the seconds are zero, so only the minutes are reported.
            If newTs.Minutes > 0 Then
                elapsedTime = String.Format("About {0} ", CalculateMinutes(newTs.Minutes))
                Exit Try
            End If

            ' Reached only for remainders under one minute.
            If newTs.Seconds > 0 Then
                elapsedTime = String.Format("About {0} ", CalculateSeconds(newTs.Seconds))
                Exit Try
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TimeElapsed", ex.Message)
        End Try

        Return elapsedTime
    End Function

    ''' <summary>
    ''' Returns an empty string for zero or negative input. Any positive count uses the plural form,
    ''' so 1 gives "1 seconds".
    ''' </summary>
    Private Function CalculateSeconds(ByVal Seconds As Integer) As String
        Dim retVal As String = String.Empty
        Try
            If Seconds > 0 Then
                retVal = String.Format("{0} seconds", Seconds)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateSeconds", ex.Message)
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Inside the Hour &gt; 0 test, Hour &lt;= 1 means exactly 1, which gives "1 hour". 2 and above
    ''' give "N hours", and zero or less gives an empty string.
    ''' </summary>
    Private Function CalculateHours(ByVal Hour As Integer) As String
        Dim retVal As String = String.Empty
        Try
            If Hour > 0 Then
                If Hour <= 1 Then
                    retVal = String.Format("{0} hour", Hour)
                Else
                    retVal = String.Format("{0} hours", Hour)
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateHours", ex.Message)
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Follows the same rules as CalculateHours: "1 minute", "N minutes", or empty for zero or
    ''' less.
    ''' </summary>
    Private Function CalculateMinutes(ByVal Minutes As Integer) As String
        Dim retVal As String = String.Empty
        Try
            If Minutes > 0 Then
                If Minutes <= 1 Then
                    retVal = String.Format("{0} minute", Minutes)
                Else
                    retVal = String.Format("{0} minutes", Minutes)
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateMinutes", ex.Message)
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Resets the title, the labels and the overall bar before a run. It then prepares the history
    ''' folder and the runner's activity persistence, and enables the end button.
    ''' </summary>
    Private Function OnBeginCollect() As Boolean
        Dim retVal As Boolean = False
        Try
            Me.Refresh()
            Me.Text = Launcher.TaskStarter.TaskName & " - GenC2 Live Compare Task Status"
            OverAllProgressBar.Value = 0
            Site1StatusLabel.Text = "Preparing to collect..."
            Site1StatusLabel.Refresh()
            Site2StatusLabel.Text = "Preparing to collect..."
            Site2StatusLabel.Refresh()
            ' The folder must exist before CreateTaskActivityPersistance is given this path.
            If Not Directory.Exists(Launcher.TaskStarter.TaskHistoryPath) Then
                Directory.CreateDirectory(Launcher.TaskStarter.TaskHistoryPath)
            End If

            taskRunner.CreateTaskActivityPersistance(Launcher.TaskStarter.TaskHistoryPath)

            cmdEndTask.Enabled = True
            retVal = True
        Catch ex As Exception
            retVal = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "OnBeginCollect", ex.Message)
        End Try
        cmdEndTask.Focus()
        ' Returns False when setup throws, so RunTask does not run; the failure is logged.
        Return retVal
    End Function

    Protected Overrides Sub OnShown(e As System.EventArgs)
        MyBase.OnShown(e)
    End Sub

    ''' <summary>
    ''' The name, priority and apartment state must all be set before Start, because
    ''' TrySetApartmentState returns False once the thread is running. If Start throws, the
    ''' stopwatch is never started and the timer shows nothing.
    ''' </summary>
    Private Sub TaskStart()
        Try
            taskRunnerThread.Name = "GenC2LiveTaskRunnerProcess"
            taskRunnerThread.Priority = ThreadPriority.AboveNormal
            taskRunnerThread.TrySetApartmentState(ApartmentState.STA)
            taskRunnerThread.Start()
            sw.Start()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareTaskRunnerForm", "TaskStart()", ex.Message)
        End Try
    End Sub

    Private Sub cmdExportLogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Replacing the source moves all the Handles-bound handlers to the new instance.
    ''' </summary>
    Public WriteOnly Property TaskRunnerEventSource() As Core.TaskRunnerStatusUpdateEventSource
        Set(ByVal value As Core.TaskRunnerStatusUpdateEventSource)
            eventSource = value
        End Set
    End Property

    ''' <summary>
    ''' Exits the whole application only when the exit was preempted. Otherwise the form stays open.
    ''' </summary>
    Private Sub taskRunner_TaskRunnerExit(ByVal sender As Object, ByVal preempted As Boolean) Handles eventSource.TaskRunnerExit

        If preempted Then
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Only signals the hub, with no arguments, and the event data is not used. A failed call is
    ''' ignored.
    ''' </summary>
    Private Sub Schedule_StatusUpdate(ByVal sender As Object, ByVal ss As ScheduleStatusEventArgs) Handles eventSource.ScheduleStatus
        Try
            HubProxy.Invoke("ScheduleNotificationStatusUpdate")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sends the update to the hub first, through TaskRunnerUpdate. It then records the site start
    ''' and fills the Site1 pane for source updates or the Site2 pane otherwise. Updates without
    ''' SiteText change no pane, but the overall bar is still recomputed.
    ''' </summary>
    Private Sub TaskRunnerStatusUpdateHandler(ByVal sender As Object, ByVal e As TaskRunnerStatusUpdateEventArgs) Handles eventSource.TaskRunnerStatusUpdate
        Try
            TaskRunnerUpdate(e)

            ' Connection string
            Dim ConnectionString As DBConnectionString = New DBConnectionString()

            ' A fresh context is opened for each update and disposed at End Using.
            Using db As SharePointContext = New SharePointContext(ConnectionString.GetConnectionString())

            If e.IsSource Then
                If e.SiteText IsNot Nothing Then
                    Dim sitedetail As New Core.Compare.SiteDetails
                    ' A SiteDetails row is added only when a start time is present, the job id is
                    ' non-zero and no row has that JobId yet, so repeated updates for one job add
                    ' a single row.
                    If e.SiteStartTime IsNot Nothing And e.JobId <> 0 Then
                        Dim list = (From lst In db.SiteDetails Where lst.JobId = e.JobId).AsQueryable
                        If list.Count <= 0 Then
                            sitedetail.TaskName = Launcher.TaskStarter.TaskName
                            sitedetail.TaskType = Launcher.TaskStarter.TaskType
                            sitedetail.JobId = e.JobId
                            sitedetail.StartTime = e.SiteStartTime
                            db.SiteDetails.Add(sitedetail)
                            db.SaveChanges()
                        End If
                    End If
                    ' If returns a String, so when not canceled and SiteStatus is Nothing, the
                    ' label is left empty.
                    Site1StatusLabel.Text = If(m_bCanceled, "Task canceled by the user. Finishing process... Please wait...", e.SiteStatus)
                    Site1Value.Text = IIf(m_bCanceled, "Task canceled by the user. Finishing process... Please wait...", e.SiteText).ToString()
                    ' These labels show the raw counts, while the copy sent to the hub uses
                    ' culture group separators.
                    Site1ItemsToProcessLabel.Text = e.WebsToProcess.ToString & " Webs, " & e.ListsToProcess.ToString & " Lists, " & e.ListItemsToProcess.ToString & " List Items "
                    Site1ItemsProcessedLabel.Text = e.WebsProcessed.ToString & " Webs, " & e.ListsProcessed.ToString & " Lists, " & e.ListItemsProcessed.ToString & " List Items "
                    Site1ItemsRemaining.Text = e.WebsRemaining.ToString & " Webs, " & e.ListsRemaining.ToString & " Lists, " & e.ListItemsRemaining.ToString & " List Items "

                    If e.SiteStatus IsNot Nothing And e.SiteStatus = "Completed" Then
                        Site1ItemsToProcessLabel.Text = ""
                        Site1ItemsProcessedLabel.Text = ""
                        Site1ItemsRemaining.Text = ""
                    End If
                    ' The bar's Value setter throws when the converted progress is outside its
                    ' Minimum..Maximum range. That exception ends the handler and is logged below.
                    Site1ProgressBar.Value = System.Convert.ToInt32(e.SiteProgress)

                End If


            Else
                If e.SiteText IsNot Nothing Then
                    Dim sitedetail As New Core.Compare.SiteDetails
                    If e.SiteStartTime IsNot Nothing And e.JobId <> 0 Then
                        Dim list = (From lst In db.SiteDetails Where lst.JobId = e.JobId).AsQueryable
                        If list.Count <= 0 Then
                            sitedetail.TaskName = Launcher.TaskStarter.TaskName
                            sitedetail.TaskType = Launcher.TaskStarter.TaskType
                            sitedetail.JobId = e.JobId
                            sitedetail.StartTime = e.SiteStartTime
                            db.SiteDetails.Add(sitedetail)
                            db.SaveChanges()
                        End If
                    End If

                    Site2StatusLabel.Text = If(m_bCanceled, "Task canceled by the user. Finishing process... Please wait...", e.SiteStatus)
                    Site2Value.Text = IIf(m_bCanceled, "Task canceled by the user. Finishing process... Please wait...", e.SiteText).ToString()
                    Site2ItemsToProcessLabel.Text = e.WebsToProcess.ToString & " Webs, " & e.ListsToProcess.ToString & " Lists, " & e.ListItemsToProcess.ToString & " List Items "
                    Site2ItemsProcessedLabel.Text = e.WebsProcessed.ToString & " Webs, " & e.ListsProcessed.ToString & " Lists, " & e.ListItemsProcessed.ToString & " List Items "
                    Site2ItemsRemaining.Text = e.WebsRemaining.ToString & " Webs, " & e.ListsRemaining.ToString & " Lists, " & e.ListItemsRemaining.ToString & " List Items "

                    If e.SiteStatus IsNot Nothing And e.SiteStatus = "Completed" Then
                        Site2ItemsToProcessLabel.Text = ""
                        Site2ItemsProcessedLabel.Text = ""
                        Site2ItemsRemaining.Text = ""
                    End If
                    Site2ProgressBar.Value = System.Convert.ToInt32(e.SiteProgress)
                End If
            End If
            End Using

            ' The overall value is the mean of the two site bars. For 60 and 35, 95 / 2 = 47.5,
            ' and Convert.ToInt32 rounds half to even, giving 48. This value also drives the
            ' TimeElapsed estimate.
            Dim TotalPercent As Integer = Site1ProgressBar.Value + Site2ProgressBar.Value
            OverAllProgressBar.Value = System.Convert.ToInt32(TotalPercent / 2)
            OverAllProgressValue.Text = OverAllProgressBar.Value.ToString & "%"

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerStatusUpdate", "Percentage Completed: " & e.PercentageCompleted, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Holds the most recent snapshot sent to the hub and is replaced on every update.
    ''' </summary>
    Dim LiveCompare As Core.Models.CompareTaskRunner = Nothing

    ''' <summary>
    ''' Formats each count with the current culture's "n" format at zero decimals, so 12345 becomes
    ''' "12,345" under en-US. Constructing the culture with useUserOverride False gives a writable
    ''' copy whose user customizations are ignored, so NumberDecimalDigits can be changed.
    ''' </summary>
    Public Sub TaskRunnerUpdate(ByVal e As TaskRunnerStatusUpdateEventArgs)
        Try
            Dim myNumberFormat = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name, False).NumberFormat
            myNumberFormat.NumberDecimalDigits = 0

            LiveCompare = New Core.Models.CompareTaskRunner(e.IsSource, e.SiteText, e.SiteStatus, e.WebsToProcess.ToString("n", myNumberFormat), e.WebsProcessed.ToString("n", myNumberFormat), e.WebsRemaining.ToString("n", myNumberFormat), _
                           e.ListsToProcess.ToString("n", myNumberFormat), e.ListsProcessed.ToString("n", myNumberFormat), e.ListsRemaining.ToString("n", myNumberFormat), e.ListItemsToProcess.ToString("n", myNumberFormat), e.ListItemsProcessed.ToString("n", myNumberFormat), e.ListItemsRemaining.ToString("n", myNumberFormat), _
                           e.SiteStartTime, e.SiteProgress, e.Name, e.JobId)
            HubProxy.Invoke("CompareTaskRunnerStatus", Launcher.TaskStarter.TaskName, Launcher.TaskStarter.TaskType, LiveCompare)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerStatusUpdate", "Percentage Completed: " & e.PercentageCompleted, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Sets the cancel flag so later status updates show the cancellation text. Me.Invoke runs the
    ''' enabled callback on the UI thread and waits for it to return.
    ''' </summary>
    Private Sub TaskRunnerCanceled(ByVal sender As Object, ByVal preempted As Boolean) Handles eventSource.TaskRunnerCancel
        Try
            m_bCanceled = True
            Site1StatusLabel.Text = "Task canceled by the user. Finishing process... Please wait..."
            Site2StatusLabel.Text = "Task canceled by the user. Finishing process... Please wait..."

            Me.Invoke(enabledCallbackHandler, preempted)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerCancel", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The hub's exit notification is sent only for the two completion statuses. The task history
    ''' is updated with False for every status, while CollectTask's Finally block passes True.
    ''' </summary>
    Private Sub TaskHistoryUpdateHandler(ByVal sender As Object, ByVal status As String, ByVal message As String) Handles eventSource.TaskHistoryUpdate
        Try
            If message = Nothing Then
                message = ""
            End If

            If status = "Completed Successfully" Or status = "Completed" Then
                HubProxy.Invoke("CompareTaskRunnerExit", Launcher.TaskStarter.TaskName, Launcher.TaskStarter.JobIds, Launcher.TaskStarter.TaskType)
            End If
            Launcher.TaskStarter.UpdateTaskHistory(status, False)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskHistoryUpdation", ex.Message)
        End Try
    End Sub

    Private Sub eventSource_TaskRunnerTransferSizeEventArgs(sender As Object, e As TaskRunnerTransferSizeEventArgs) Handles eventSource.TaskRunnerTransferSize
        Try
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "eventSource_TaskRunnerTransferSizeEventArgs", "eventSource_TaskRunnerTransferSizeEventArgs", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only closes the form, and the FormClosing handler here is empty.
    ''' </summary>
    Private Sub cmdEndTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEndTask.Click
        Try

            Close()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "cmdEndTask_Click", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The hub connection is awaited before the task starts, so HubProxy exists when updates begin.
    ''' If connecting throws, the error is logged and TaskStart never runs.
    ''' </summary>
    Private Async Sub LiveCompareTaskRunnerForm_Load(sender As Object, e As EventArgs)
        Try
            Await ConnectAsync()
            TaskStart()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareTaskRunnerForm", "Load", ex.Message)
        End Try
    End Sub

    Private Sub LiveCompareTaskRunnerForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

    End Sub

    Private Async Sub watcher_Changed(sender As Object, e As FileSystemEventArgs)

    End Sub

End Class
