' Shows a progress window for a single task run and relays its progress to a local SignalR hub. On
' load, the form connects to the hub, hides the window's system menu, starts watching the task
' history folder for deletions, and launches a worker thread that prepares the run and calls
' RunTask on the task runner core. The runner's events arrive through the WithEvents eventSource
' field. They update the progress bars and labels, write task history through TaskStarter, and
' forward progress, run-time and completion messages to the hub. A timer turns the stopwatch time
' and the overall progress into an elapsed time and a remaining-time estimate. The worker writes a
' final history entry when it ends, and a deletion in the watched folder writes the same entry and
' closes the form.
Option Strict On
Imports System
Imports System.IO
Imports System.Threading
Imports Microsoft.AspNet.SignalR.Client
Imports Launcher
Imports Pelvera.SPInsight.Core.ProcessManagement
Imports Pelvera.Windows.Application.Logging
Imports Pelvera.SPInsight.Core
Public Class MainForm
    Inherits Form


#Region " Declarations and Enumerations "
    ''' <summary>
    ''' Measures the run from the moment the worker thread starts. While it is running, each
    ''' ElapsedTimer tick reports elapsed and remaining time, and stopping it ends those reports.
    ''' </summary>
    Private TaskStopWatch As New Stopwatch
    ''' <summary>
    ''' True while the form shows its expanded 560x232 details size and false at the collapsed
    ''' 560x177 size.
    ''' </summary>
    Private IsFormResized As Boolean = False
    Private classificationSiteUrl As String
    Private m_HubProxy As Microsoft.AspNet.SignalR.Client.IHubProxy
    ''' <summary>
    ''' Used as given, because StartHubConnection disables the client's default "/signalr" suffix.
    ''' </summary>
    Private Const ServerURI As String = "http://localhost:8080/signalr"
    Private connection As Microsoft.AspNet.SignalR.Client.HubConnection
    ''' <summary>
    ''' Watches ReportPath with no Filter set, so the Deleted event fires for a deletion of any file
    ''' in that folder.
    ''' </summary>
    Private watcher As FileSystemWatcher = New FileSystemWatcher()
    Private m_TaskRunner As Core.ITaskRunner
    ''' <summary>
    ''' Once set by a cancel event, it stays true, and every later status update shows the cancel
    ''' message instead of the runner's site status.
    ''' </summary>
    Private m_bCancel As Boolean = False
    ''' <summary>
    ''' Read from TaskStarter when the form is constructed, so a later change to TaskHistoryPath
    ''' does not move the watched folder.
    ''' </summary>
    Private ReadOnly ReportPath As String = TaskStarter.TaskHistoryPath
    Private ReadOnly TaskRunnerWatcherFile As String = Path.Combine(ReportPath, "TaskRunner.watch")
#End Region
    ''' <summary>
    ''' Because Handles clauses bind to this field, assigning a new source detaches every handler
    ''' below from the old object and attaches it to the new one.
    ''' </summary>
    Private WithEvents eventSource As Core.TaskRunnerStatusUpdateEventSource
    ''' <summary>
    ''' Created with the form and started once by TaskStart, because a Thread object cannot be
    ''' started a second time.
    ''' </summary>
    Private m_TaskRunnerThread As New Thread(AddressOf TaskStartThreadProcess)
    Private m_CloseFormCallback As SimpleAction = New SimpleAction(AddressOf TaskRunnerProcessExit)
    ''' <summary>
    ''' Marshals cancel-button enabling onto the UI thread through Control.Invoke.
    ''' </summary>
    Private m_EnableCancelCallback As EnableSetter = New EnableSetter(AddressOf DoCancelTaskRunner)
    ''' <summary>
    ''' Builds the task runner from the TaskStarter settings and takes its event source, so the
    ''' runner's events reach this form's handlers before any work starts.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()
        'Instantiate TaskRunner core instance
        m_TaskRunner = New ProcessManagement.TaskRunnerCore(TaskStarter.TaskName, _
                                                            TaskStarter.TaskType, _
                                                            TaskStarter.UserAccount, _
                                                            TaskStarter.Credentials, _
                                                            TaskStarter.AuthenticationMode, False, _
                                                            TaskStarter.ReportPrefixed, _
                                                            TaskStarter.ReimportTaskSettingsPath)
        'Assign TaskRunnerCore event source to Form level event source
        Me.eventSource = m_TaskRunner.TaskRunnerEventSource
        ' Starts in the collapsed size, which matches the size btExpander_Click uses for its "Show
        ' details" state.
        Me.Size = New Drawing.Size(560, 177)
        ' The load handler does the hub connection, the watcher setup and the thread start, so the
        ' task only runs once the form is loading.
        AddHandler Me.Load, AddressOf MainForm_Load
    End Sub
    ''' <summary>
    ''' Connects to the local hub and keeps only the proxy. Callers must await it before using
    ''' m_HubProxy.
    ''' </summary>
    Private Async Function StartHubConnection() As Threading.Tasks.Task
        Dim HubConnection = New Microsoft.AspNet.SignalR.Client.HubConnection(ServerURI, False)
        ' The SignalR client requires hub proxies to be created before Start, so this order must
        ' be kept.
        m_HubProxy = HubConnection.CreateHubProxy("MyHub")
        Await HubConnection.Start()
    End Function

    ''' <summary>
    ''' Handler for "handleReponse" messages from the hub. It only logs the text, and its return
    ''' value is discarded by the registering lambda.
    ''' </summary>
    Private Function OnResponseReceived(data As String) As Object
        ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "OnResponseReceived", data)
        Return Nothing
    End Function
    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        MyBase.OnShown(e)
    End Sub
    ''' <summary>
    ''' Runs the worker thread and then starts the stopwatch. A second call throws on Start, and the
    ''' exception is logged without restarting the stopwatch.
    ''' </summary>
    Private Sub TaskStart()
        Try
            'Starts the TaskRunner Thread
            m_TaskRunnerThread.Name = "SPInsightTaskRunnerProcess"
            m_TaskRunnerThread.Priority = ThreadPriority.AboveNormal
            ' The apartment state can only be set before Start, so this line must stay ahead of
            ' it.
            m_TaskRunnerThread.TrySetApartmentState(ApartmentState.STA)
            m_TaskRunnerThread.Start()
            TaskStopWatch.Start()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskStart()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reassigning this rewires all Handles-bound event handlers to the given source, replacing the
    ''' one taken from the task runner in the constructor.
    ''' </summary>
    Public WriteOnly Property TaskRunnerEventSource() As Core.TaskRunnerStatusUpdateEventSource
        Set(ByVal value As Core.TaskRunnerStatusUpdateEventSource)
            eventSource = value
        End Set
    End Property

    ''' <summary>
    ''' Raised from the runner's side, so the style change is marshaled to the UI thread. Invoke
    ''' blocks the caller until the progress bar style is set.
    ''' </summary>
    Private Sub MarqueeMode(ByVal sender As Object, ByVal bMarquee As Boolean) Handles eventSource.TaskRunnerMarquee
        'True - Marquee mode, False - Block mode
        If bMarquee Then
            Me.ExportProgress.Invoke(New ProgressStyleSetter(AddressOf DoSetMarquee), ProgressBarStyle.Marquee)
        Else
            Me.ExportProgress.Invoke(New ProgressStyleSetter(AddressOf DoSetMarquee), ProgressBarStyle.Blocks)
        End If
    End Sub

    ''' <summary>
    ''' Exits only when the flag is true. A false value leaves the form running.
    ''' </summary>
    Private Sub TaskRunnerExit(ByVal sender As Object, ByVal bExit As Boolean) Handles eventSource.TaskRunnerExit
        'Exit Application 
        If bExit Then
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Fills a schedule status model from the event data and TaskStarter, then notifies the hub.
    ''' </summary>
    Private Sub eventSource_ScheduleStatus(ByVal sender As Object, ByVal e As ScheduleStatusEventArgs) Handles eventSource.ScheduleStatus
        Try
            Dim scheduleStatus As New Models.ScheduleStatusUpdateViewModel
            scheduleStatus.URL = e.SiteUrl
            scheduleStatus.PublishPath = e.PublishPath
            scheduleStatus.TaskName = TaskStarter.OriginalTaskName
            scheduleStatus.TaskType = TaskStarter.TaskType
            scheduleStatus.ReportName = TaskStarter.TaskName
            scheduleStatus.ExportPath = e.ExportPath
            scheduleStatus.ScheduleType = e.ScheduleType
            ' Any failure here, including a hub call error, is discarded without logging.
            m_HubProxy.Invoke("ScheduleNotificationStatusUpdate")
         
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Sends the remaining-time estimate to the hub only while the stopwatch runs, so nothing is
    ''' sent before TaskStart or after TaskRunnerProcessExit stops it.
    ''' </summary>
    Private Sub ElapsedTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ElapsedTimer.Tick
        Try
            If TaskStopWatch.IsRunning Then
                Dim ts As TimeSpan = TaskStopWatch.Elapsed
                Dim remainingTime As String = TimeElapsed(ts)
                ' TimeElapsed returns an empty string while overall progress is 0 or when an error
                ' is logged, and in those cases no hub message is sent.
                If remainingTime <> String.Empty Then
                    m_HubProxy.Invoke("ProgressStatusRunTime", TaskStarter.TaskName, TaskStarter.TaskType, remainingTime.ToString())
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TimeElapsed", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each status to task history as a non-final entry. When the status is "Completed", it
    ''' also sends the exit message for the first job id to the hub.
    ''' </summary>
    Private Sub TaskHistoryUpdate(ByVal sender As Object, ByVal Status As String, ByVal JobAction As String) Handles eventSource.TaskHistoryUpdate
        Try
            'Mark the task as started in the TaskHistory table
            TaskStarter.UpdateTaskHistory(Status, False)
            'Reset the JobAction variable to blank when the Job action value set as nothing.
            If JobAction = Nothing Then
                ' VB compares Nothing to a string as an empty string, so this runs for both
                ' Nothing and "". The hub then always receives a non-null JobAction.
                JobAction = ""
            End If

            ' The match is an exact, case-sensitive comparison, so any other status text only
            ' updates history.
            If Status = "Completed" Then

                'Job Update
                m_HubProxy.Invoke("ProgressStatusExit", TaskStarter.OriginalTaskName, TaskStarter.TaskName, TaskStarter.TaskType, TaskStarter.JobIds(0), JobAction)

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskHistoryUpdate", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Updates the form's own controls first, then sends the same event to the hub as a progress
    ''' model with formatted counts.
    ''' </summary>
    Private Sub eventSource_TaskRunnerStatusUpdate(ByVal sender As Object, ByVal e As Pelvera.SPInsight.Core.TaskRunnerStatusUpdateEventArgs) Handles eventSource.TaskRunnerStatusUpdate
        Try
            TaskRunnerStatusUpdate(e)
            Dim Progress As System.Globalization.NumberFormatInfo
            ' A fresh CultureInfo built from the current culture name is writable, unlike the
            ' current culture's own format, so its NumberFormat can be changed here.
            Dim ci As New Globalization.CultureInfo(Globalization.CultureInfo.CurrentCulture.Name, False)
            Progress = ci.NumberFormat
            ' With zero decimals the "n" format keeps group separators only, so under en-US 12345
            ' becomes "12,345" and the line reads like "12,345 Webs, 40 Lists, 7 List Items ".
            Progress.NumberDecimalDigits = 0
            Dim objProgressModel As New Models.ProgressViewModel
            objProgressModel.ReportName = TaskStarter.TaskName
            objProgressModel.SiteText = e.SiteText
            objProgressModel.SiteStatus = e.SiteStatus
            objProgressModel.ProgressValue = e.SiteProgress
            objProgressModel.JobId = TaskStarter.JobIds(0)
            'Create Progress Items info
            objProgressModel.ItemsToProcess = e.WebsToProcess.ToString("n", Progress) & " Webs, " & e.ListsToProcess.ToString("n", Progress) & " Lists, " & e.ListItemsToProcess.ToString("n", Progress) & " List Items "
            objProgressModel.ItemsProcessed = e.WebsProcessed.ToString("n", Progress) & " Webs, " & e.ListsProcessed.ToString("n", Progress) & " Lists, " & e.ListItemsProcessed.ToString("n", Progress) & " List Items "
            objProgressModel.ItemsRemaining = e.WebsRemaining.ToString("n", Progress) & " Webs, " & e.ListsRemaining.ToString("n", Progress) & " Lists, " & e.ListItemsRemaining.ToString("n", Progress) & " List Items "
            m_HubProxy.Invoke("ProgressStatus", objProgressModel)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerStatusUpdate", "Percentage Completed: " & e.SiteProgress, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the status text and both progress bars. ProgressBar.Value throws when the value is
    ''' outside the bar's Minimum to Maximum range, and that exception is logged here.
    ''' </summary>
    Private Sub TaskRunnerStatusUpdate(ByVal e As Core.TaskRunnerStatusUpdateEventArgs)
        Try
            ' IIf evaluates both branches before choosing one. The cancel flag decides which text
            ' is shown.
            lblActionName.Text = CType(IIf(m_bCancel, "Task canceled by the user. Finishing process... Please wait...", e.SiteStatus), String)
            ExportProgress.Value = e.PercentageCompleted
            OverallProgress.Value = e.SiteProgress
            ' The percentage label is rewritten only when the overall progress changes. Because
            ' the cached value starts at 0, a first progress of 0 leaves the label untouched.
            If iOverallPercentage <> e.SiteProgress Then
                OverallPercentageLabel.Text = CType(e.SiteProgress, String) & "% "
                iOverallPercentage = e.SiteProgress
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerStatusUpdate()", "Percentage Completed: " & e.SiteProgress, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the cancel flag so later status updates keep the cancel message. The button state is
    ''' then set on the UI thread.
    ''' </summary>
    Private Sub TaskRunnerCancel(ByVal sender As Object, ByVal bEnabled As Boolean) Handles eventSource.TaskRunnerCancel
        Try
            m_bCancel = True
            lblActionName.Text = "Task canceled by the user. Finishing process... Please wait..."
            Me.Invoke(m_EnableCancelCallback, bEnabled)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerCancel", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the account in TaskStarter with the connecting source user, then records the
    ''' event's remarks as a non-final history entry.
    ''' </summary>
    Private Sub eventSource_TaskRunnerScheduleUserConnection(ByVal sender As Object, ByVal e As Core.TaskRunnerScheduledUserConnectionEventArgs) Handles eventSource.TaskRunnerScheduleUserConnection
        Try
            TaskStarter.UserAccount = e.SourceDomainUserName
            'Update RunTask Schedule History
            TaskStarter.UpdateTaskHistory(e.Remarks, False)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "eventSource_TaskRunnerScheduleUserConnection", ex.Message)
        End Try

    End Sub

    Private Sub eventSource_TaskRunnerTransferSize(ByVal sender As Object, ByVal e As Core.TaskRunnerTransferSizeEventArgs) Handles eventSource.TaskRunnerTransferSize
    End Sub

    ''' <summary>
    ''' Draws an etched border for the container panel at the action panel's position.
    ''' </summary>
    Private Sub MainForm_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles ContainerPanel.Paint
        Dim g As Graphics = e.Graphics
        ' Specify the style of line to draw - Raised or Sunken 
        Dim style As Border3DStyle = Border3DStyle.Etched
        Dim borderRectangle As Rectangle = New Rectangle(ActionPanel.Location, ContainerPanel.Size)
        borderRectangle.Width -= 10
        borderRectangle.Height -= 10
        ' Shrinking by 10 and then inflating by 5 on each side restores the container's size and
        ' moves the origin up and left by 5. For example, ActionPanel at (12,8) with a 500x100
        ' container gives a border at (7,3) of size 500x100.
        borderRectangle.Inflate(5, 5)
        ' Call method DrawBorder3D, passing it a Rectangle and a Border3DStyle 
        ControlPaint.DrawBorder3D(g, borderRectangle, style)
    End Sub

    ''' <summary>
    ''' With the system menu removed at load, this button is the form's visible way to close.
    ''' </summary>
    Private Sub cmdEndTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEndTask.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Prepares the window and the history folder before the run. Returning False makes the worker
    ''' skip RunTask entirely.
    ''' </summary>
    Private Function OnBeginCollect() As Boolean
        OnBeginCollect = False
        Try
            ' These calls run on the worker thread, and Refresh repaints each control immediately
            ' instead of waiting for the message loop.
            Me.Refresh()
            Me.Text = TaskStarter.TaskName + " - GenC2 Task Status"
            lblStartTime.Text = TaskStarter.StartTime.ToLongDateString + " " + TaskStarter.StartTime.ToLongTimeString
            'Refresh() the lblStartTimeForm
            lblStartTime.Refresh()
            OverallProgress.Value = 0
            'change the status label to PREPARING
            lblActionName.Text = "Preparing to collect..."
            'Refresh() the lblActionName form
            lblActionName.Refresh()
            'Creates the LogPath Folder; if it does not exists;
            If Not System.IO.Directory.Exists(TaskStarter.TaskHistoryPath) Then
                ' The folder must exist before the task activity persistence is created in it.
                System.IO.Directory.CreateDirectory(TaskStarter.TaskHistoryPath)
            End If
            'Create Task Activity Persistance
            m_TaskRunner.CreateTaskActivityPersistance(TaskStarter.TaskHistoryPath)
            ' End Task becomes usable only after preparation succeeds. An exception before this
            ' point leaves it in its designer state.
            cmdEndTask.Enabled = True
            OnBeginCollect = True
        Catch ex As Exception
            OnBeginCollect = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "OnBeginCollect", ex.Message)
        End Try
        Return OnBeginCollect
    End Function

    ''' <summary>
    ''' Worker thread body. It runs preparation and the task, logs the result, and records the final
    ''' history entry in Finally, so the entry is written on success, failure or skipped runs.
    ''' </summary>
    Private Sub TaskStartThreadProcess()
        'Setup an initial status for the export operation
        Dim TaskStatus As RunTaskResult = RunTaskResult.ByCancellation
        Try
            'Start the Classification process which will be running in the background
            If OnBeginCollect() = True Then
                'Call RunTask Process.
                TaskStatus = m_TaskRunner.RunTask(TaskStarter.TaskName, TaskStarter.TaskAlreadyRunning)
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", TaskStatus.ToString())
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", ex.Message)
        Finally
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", TaskStarter.StatusRemarks)
            ' True marks this as the closing history entry, and the same call is made when the
            ' watcher sees a deletion.
            TaskStarter.UpdateTaskHistory(TaskStarter.StatusRemarks, True)
        End Try

    End Sub

    ''' <summary>
    ''' Parameterless delegate type for m_CloseFormCallback, which wraps TaskRunnerProcessExit.
    ''' </summary>
    Private Delegate Sub SimpleAction()
    ''' <summary>
    ''' Stopping the stopwatch first ends the run-time reports sent by the timer.
    ''' </summary>
    Private Sub TaskRunnerProcessExit()
        'Stop Timer and exit application
        TaskStopWatch.Stop()
        Application.Exit()
    End Sub

    Private Sub ExitApplication(ByVal sender As Object, ByVal e As System.EventArgs)
        'Stop Timer and exit application
        TaskStopWatch.Stop()
        Application.Exit()
    End Sub

    Private Sub DoCancelTaskRunner(ByVal bEnabledButton As Boolean)
        cmdEndTask.Enabled = bEnabledButton
    End Sub

    Private Sub DoSetMarquee(ByVal style As ProgressBarStyle)
        ExportProgress.Style = style
    End Sub

    ''' <summary>
    ''' Writes elapsed time to TimeLabel and returns the remaining-time text, also shown in
    ''' estimatedTime. On an error, it returns whatever text was built before the failure.
    ''' </summary>
    Private Function TimeElapsed(ByVal elapsedTime As TimeSpan) As String
        Dim strRemainingTime As String = String.Empty
        Try
            Dim ActualTime As String
            ActualTime = $"{elapsedTime.Days:00}.{elapsedTime.Hours:00}:{elapsedTime.Minutes:00}:{elapsedTime.Seconds:00}"
            ' The elapsed label is updated before the zero-progress check, so it keeps ticking
            ' while no estimate exists.
            Me.TimeLabel.Text = String.Format("{0:00}.{1:00}:{2:00}:{3:00}",
                                              elapsedTime.Days, elapsedTime.Hours,
                                              elapsedTime.Minutes, elapsedTime.Seconds)
            Dim averageProgressTime As TimeSpan
            ' Remaining seconds are elapsed seconds per overall point times the points left. For
            ' example, 120 s at 20 of 100 gives 120 / 20 * 80 = 480 s, shown as "About 8 minutes".
            ' At 0 progress no estimate is made and an empty string is returned.
            If OverallProgress.Value = 0 Then
                Return strRemainingTime
            End If
            ' The division runs in Double and CType rounds to the nearest Integer. A result too
            ' large for Integer throws OverflowException, which is logged and leaves the result
            ' empty.
            Dim Seconds As Integer = CType(elapsedTime.TotalSeconds / OverallProgress.Value * (OverallProgress.Maximum - OverallProgress.Value), Integer)
            averageProgressTime = TimeSpan.FromSeconds(Seconds)

            ' Milliseconds is always zero here because the span is built from whole seconds.
            strRemainingTime = String.Format("{0:D2}:{1:D2}:{2:D2}:{3:D2}",
                                          averageProgressTime.Hours,
                                          averageProgressTime.Minutes,
                                          averageProgressTime.Seconds,
                                          averageProgressTime.Milliseconds)

            ' Whole hours are counted from TotalHours, so whole days are included. When hours,
            ' minutes and seconds are all zero, the D2 string above is returned as it is.
            If (averageProgressTime.TotalHours >= 1) Then
                strRemainingTime = $"About {CalculateHours(CInt(Math.Truncate(averageProgressTime.TotalHours)))}"
            ElseIf (averageProgressTime.Minutes > 0 And averageProgressTime.Seconds > 0) Then
                'get the average time for minute and second
                strRemainingTime = $"About {CalculateMinutes(averageProgressTime.Minutes)} and {CalculateSeconds(averageProgressTime.Seconds)}"
            ElseIf (averageProgressTime.Minutes > 0) Then
                strRemainingTime = $"About {CalculateMinutes(averageProgressTime.Minutes)} "
            ElseIf (averageProgressTime.Seconds > 0) Then
                strRemainingTime = $"About {CalculateSeconds(averageProgressTime.Seconds)} "
            End If
            ' Only reached when an estimate was computed, so a zero-progress tick leaves the
            ' previous estimate on screen.
            Me.estimatedTime.Text = strRemainingTime.ToString()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TimeElapsed", ex.Message)
        End Try
        Return strRemainingTime
    End Function
    ' calculate Seconds
    Private Function CalculateSeconds(ByVal seconds As Integer) As String
        Dim Time As String = String.Empty
        Try
            ' Zero or negative input gives an empty string, so 45 returns "45 seconds" and 0
            ' returns "".
            If (seconds > 0) Then
                Time = $"{seconds} seconds"
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateSeconds", ex.Message)
        End Try
        Return Time
    End Function
    ' calculate hours
    Private Function CalculateHours(ByVal hours As Integer) As String
        Dim Time As String = String.Empty
        Try
            If (hours > 0) Then
                ' Since hours is already positive, only exactly 1 takes the singular form. For
                ' example, 1 gives "1 hour" and 3 gives "3 hours".
                If (hours <= 1) Then
                    Time = $"{hours} hour"
                Else
                    Time = $"{hours} hours"
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateHours", ex.Message)
        End Try
        Return Time
    End Function
    'calculate minutes
    Private Function CalculateMinutes(ByVal minutes As Integer) As String
        Dim Time As String = String.Empty
        Try
            If (minutes > 0) Then
                ' Since minutes is already positive, only exactly 1 takes the singular form. For
                ' example, 1 gives "1 minute" and 12 gives "12 minutes".
                If (minutes <= 1) Then
                    Time = $"{minutes} minute"
                Else
                    Time = $"{minutes} minutes"
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateMinutes", ex.Message)
        End Try
        Return Time
    End Function
    'shrink expand - dialog
    Private Sub btExpander_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btExpander.Click
        Try
            ' Toggles between the collapsed and expanded heights. The ampersand in the text makes
            ' D the button's access key.
            If IsFormResized Then
                btExpander.Text = "Show &details"
                Me.Size = New Drawing.Size(560, 177)
                IsFormResized = False
            Else
                btExpander.Text = "Hide &details"
                Me.Size = New Drawing.Size(560, 232)
                IsFormResized = True
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "btExpander_Click", ex.Message)
        End Try
    End Sub

    'refresh for current percentage
    Private iOverallPercentage As Integer
#Region " External Actions "
    ''' <summary>
    ''' The order matters here. The hub must be connected before the task starts sending progress,
    ''' and the watcher must be armed before the worker runs. If the hub connection fails, the
    ''' exception is logged and the task thread is never started.
    ''' </summary>
    Private Async Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Await StartHubConnection()
            m_HubProxy.[On](Of String)("handleReponse", Sub(message) OnResponseReceived(message))

            '1. Hide process exit from the controlbox menu
            Dim lngCurStyle As Long
            Dim hwnd As IntPtr = Me.Handle
            'Hide Close Button
            lngCurStyle = NativeMethods.GetWindowLong(hwnd, NativeMethods.GWL_STYLE) And Not NativeMethods.WS_SYSMENU
            NativeMethods.SetWindowLong(hwnd, NativeMethods.GWL_STYLE, lngCurStyle)
            '3. If watcher file found then start the overall process instance.
            If System.IO.File.Exists(TaskRunnerWatcherFile) Then System.IO.File.Delete(TaskRunnerWatcherFile)
            watcher.Path = ReportPath
            watcher.EnableRaisingEvents = True
            AddHandler watcher.Deleted, AddressOf watcher_Deleted
            TaskStart()

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Load", ex.Message)
        End Try
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    End Sub

    ''' <summary>
    ''' FileSystemWatcher raises this on a thread-pool thread. It records the final history entry
    ''' and then closes the form.
    ''' </summary>
    Private Async Sub watcher_Deleted(sender As Object, e As FileSystemEventArgs)
        'Task is stopped
        'Assign the client status code as failed/interrupted
        TaskStarter.UpdateTaskHistory(TaskStarter.StatusRemarks, True)
        'Exit from the process
        Me.Close()
    End Sub


#End Region

    ''' <summary>
    ''' Delegate passed to Control.Invoke so that MarqueeMode can change the progress bar style on
    ''' the UI thread.
    ''' </summary>
    Private Delegate Sub ProgressStyleSetter(ByVal style As ProgressBarStyle)
    ''' <summary>
    ''' Delegate passed to Control.Invoke so that TaskRunnerCancel can set the End Task button state
    ''' on the UI thread.
    ''' </summary>
    Private Delegate Sub EnableSetter(ByVal bEnabled As Boolean)
End Class
