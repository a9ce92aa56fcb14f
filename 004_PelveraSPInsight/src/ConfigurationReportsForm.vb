' Runs one configuration-report task and shows its progress in a small status window. On load it
' connects to a local SignalR hub and then starts a dedicated thread that runs Collect. Collect
' prepares the task history folder, copies and reads back the task settings, builds a
' ReportProperties object and hands it to the task runner. Progress, cancel, exit and schedule
' events come back through the runner's event source; the form uses them to switch the progress
' bar style, update the End Task button, write task history and notify the hub.
' Launcher.TaskStarter is the shared state: it supplies the task name, paths, account and job ids,
' and receives history updates.
Imports System.IO
Imports System.Threading
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.Models
Imports Pelvera.Windows.Application.Logging

Imports Microsoft.AspNet.SignalR.Client


Public Class ConfigurationReportsForm

#Region "Variables"
    ''' <summary>
    ''' Started in TaskStart right after the runner thread starts, and stopped by ForceEndTask or
    ''' BtnTerminateInvocation. Each ElapsedTimer tick reads its Elapsed value to refresh the time
    ''' labels.
    ''' </summary>
    Private _indicateElapsedTime As New Stopwatch
    ''' <summary>
    ''' Tracks whether the details area is shown; btExpander_Click flips it together with the form
    ''' height.
    ''' </summary>
    Private _expanded As Boolean = False
    Private strCurrentVersionText As String
    Private hubProxy As IHubProxy    ' For SignalR
    ''' <summary>
    ''' The connection is built with useDefaultUrl set to False, so this URL is used exactly as
    ''' written and must already include the hub path.
    ''' </summary>
    Private Const ServerURI = "http://localhost:8080/signalr"   ' For SignalR
    Private conn As HubConnection    ' For SignalR
    Private methodArray As String() = {"Content Databases", "Managed Metadata Collection", "Page Visits", "Site Collection Summary", "Web Application Summary", "Authentication Providers", "Site Collection Administrators", "Sandboxed Solutions", "Site Collection Features", "Blocked File Types", "SharePoint Designer Settings - Site Collection Level", "Site Collection Quotas and Locks", "Alternate Access Mappings", "Site Collection Workflow Templates", "Farm Features", "Web Application Features", "Web Application User Permissions", "Web Part Pages Security", "Resource Throttling Settings", "Self Service Site Management", "SharePoint Designer Settings - Web Application Level", "Web Application Use Confirmation and Deletion", "Alternate Access Mappings - External Resource", "Data Retrieval Settings", "Managed Paths", "Web Application E-Mail Settings", "Web Application General Settings", "Search Application Managed Properties", "Search Application Crawled Properties"}
    Private iCount As Integer = 0
    Private dTotalTransferredBytes As Double
    Private completionFlag As Boolean = False
    Private watcher As New FileSystemWatcher()
    Private taskRunner As ITaskRunner
    Private HasCancelInitiated As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so every Handles clause below follows whichever source is assigned here.
    ''' Assigning a new source detaches those handlers from the old one and attaches them to the new
    ''' one.
    ''' </summary>
    Private WithEvents eventSource As TaskRunnerStatusUpdateEventSource
    ''' <summary>
    ''' Bound to Collect when the form is created. A Thread can be started only once, so TaskStart
    ''' must not run twice for the same form.
    ''' </summary>
    Private taskRunnerThread As New Thread(AddressOf Collect)
    ''' <summary>
    ''' These delegates are kept as fields so code on another thread can pass them to Invoke and
    ''' have the UI change run on the form's thread.
    ''' </summary>
    Private exitInvoker As New ExitHandler(AddressOf ForceEndTask)
    Private setEnabledInvoker As New SetEnabledHandler(AddressOf SetEndTaskEnabled)
#End Region

    Private Delegate Sub ExitHandler()
    Private Delegate Sub ProgressStyleHandler(ByVal style As ProgressBarStyle)
    Private Delegate Sub SetEnabledHandler(ByVal bEnabled As Boolean)

    Sub New()

        InitializeComponent()
        ' All runner settings are read from Launcher.TaskStarter, so those values must be set
        ' before the form is constructed.
        taskRunner = New ProcessManagement.TaskRunnerCore(Launcher.TaskStarter.TaskName, Launcher.TaskStarter.TaskType, Launcher.TaskStarter.UserAccount, Launcher.TaskStarter.Credentials, Launcher.TaskStarter.AuthenticationMode, False, Launcher.TaskStarter.ReportPrefixed, Launcher.TaskStarter.ReimportTaskSettingsPath)
        ' Assigning the runner's source here hooks every Handles method below to the runner's
        ' events.
        eventSource = taskRunner.TaskRunnerEventSource
        ' 560 by 177 is the collapsed size; btExpander_Click switches between this and 560 by 232.
        Me.Size = New Drawing.Size(560, 177)
        ' The handler is attached here rather than with Handles, and it is the only path that
        ' connects to the hub and starts the task.
        AddHandler Load, AddressOf ConfigurationReportsForm_Load

    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        MyBase.OnShown(e)
    End Sub

    ''' <summary>
    ''' Receives hub messages registered under "handleReponse" in the load handler and only writes
    ''' them to the error log; the lambda discards the return value.
    ''' </summary>
    Private Function OnResponseReceived(ByVal message As String) As Object
        ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationReportsForm", "OnResponseReceived", message)
        Return Nothing
    End Function

    ' Event handlers
    Public WriteOnly Property TaskRunnerEventSource() As TaskRunnerStatusUpdateEventSource
        Set(ByVal value As TaskRunnerStatusUpdateEventSource)
            eventSource = value
        End Set
    End Property

    Private Sub eventSource_TaskRunnerMarquee(ByVal sender As Object, ByVal needMarquee As Boolean) Handles eventSource.TaskRunnerMarquee
        ' Invoke runs SetProgressStyle on the thread that owns the progress bar, so the change
        ' works even when the event is raised from the runner's thread. Marquee shows
        ' indeterminate progress, and Blocks shows the bar's value.
        If needMarquee Then
            ExportProgress.Invoke(New ProgressStyleHandler(AddressOf SetProgressStyle), New Object() {System.Windows.Forms.ProgressBarStyle.Marquee})
        Else
            ExportProgress.Invoke(New ProgressStyleHandler(AddressOf SetProgressStyle), New Object() {System.Windows.Forms.ProgressBarStyle.Blocks})
        End If
    End Sub

    Private Sub eventSource_ReportStartEventUpdate(sender As Object, e As Pelvera.SPInsight.Core.ReportStartEventArgs) Handles eventSource.ReportStartEventUpdate
    End Sub

    Private Sub eventSource_TaskRunnerExit(ByVal sender As Object, ByVal result As Boolean) Handles eventSource.TaskRunnerExit
        ' Only a True result closes the application; False leaves the status window open.
        If result Then
            Application.Exit()
        End If
    End Sub

    Private Async Sub eventSource_TaskHistoryUpdate(ByVal sender As Object, ByVal taskPath As String, ByVal completedText As String) Handles eventSource.TaskHistoryUpdate
    End Sub

    Private Async Sub eventSource_TaskRunnerStatusUpdate(ByVal sender As Object, ByVal update As TaskRunnerStatusUpdateEventArgs) Handles eventSource.TaskRunnerStatusUpdate
    End Sub

    Private Sub eventSource_ScheduleStatus(ByVal sender As Object, e As Pelvera.SPInsight.Core.ScheduleStatusEventArgs) Handles eventSource.ScheduleStatus
        ' The hub call is started without waiting for it, and any exception thrown while starting
        ' it is caught and dropped, so schedule updates never stop the handler.
        Try
            hubProxy.Invoke("ScheduleNotificationStatusUpdate")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub TaskRunnerCancel(sender As Object, taskCancelled As Boolean) Handles eventSource.TaskRunnerCancel
        Try
            ' The End Task button's Enabled state is set to taskCancelled through Invoke so it
            ' changes on the form's thread; any failure here is only logged.
            HasCancelInitiated = True
            lblActionName.Text = "Task canceled by the user. Finishing process... Please wait..."
            Me.Invoke(setEnabledInvoker, taskCancelled) ' Enable or disable cancel button.
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationReportsForm", "TaskRunnerCancel", ex.Message)
        End Try
    End Sub

    Private Sub TaskRunnerScheduledUserConnection(sender As Object, e As Pelvera.SPInsight.Core.TaskRunnerScheduledUserConnectionEventArgs) Handles eventSource.TaskRunnerScheduleUserConnection
        ' Records the account the scheduled run connected as and appends the runner's remarks to
        ' the task history, passing False where Collect's final update passes True.
        Launcher.TaskStarter.UserAccount = e.SourceDomainUserName
        Launcher.TaskStarter.UpdateTaskHistory(e.Remarks, False)
    End Sub

    Private Sub eventSource_TaskRunnerTransferSize(ByVal sender As Object, ByVal transferredBytes As TaskRunnerTransferSizeEventArgs) Handles eventSource.TaskRunnerTransferSize
    End Sub

    Private Sub RunTaskForm_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim style As Border3DStyle = Border3DStyle.Etched
        ' The border starts at ActionPanel's position with ContainerPanel's size, is shrunk by 10
        ' and then inflated by 5 on every side. Its net size equals ContainerPanel, and its corner
        ' moves 5 pixels up and left. Example: ActionPanel at (12, 40) with a 500 by 100
        ' ContainerPanel gives 490 by 90, then x 7, y 35, 500 by 100.
        Dim borderRect As New Rectangle(ActionPanel.Location, ContainerPanel.Size)
        borderRect.Width = borderRect.Width - 10
        borderRect.Height = borderRect.Height - 10
        borderRect.Inflate(5, 5)
        ControlPaint.DrawBorder3D(g, borderRect, style)
    End Sub

    Private Sub SetProgressStyle(ByVal style As ProgressBarStyle)
        ExportProgress.Style = style
    End Sub

    Private Sub TaskStart()
        Try
            ' Name, priority and apartment state must be set before Start. TrySetApartmentState
            ' returns False rather than throwing when STA can't be applied, so the thread still
            ' starts.
            taskRunnerThread.Name = "SPInsightTaskRunnerProcess"
            taskRunnerThread.Priority = ThreadPriority.AboveNormal
            taskRunnerThread.TrySetApartmentState(ApartmentState.STA)
            taskRunnerThread.Start()

            ' The stopwatch starts only if the thread started without error; otherwise the
            ' exception is logged and the elapsed time stays at zero.
            _indicateElapsedTime.Start()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationReportsForm", "TaskStart()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on taskRunnerThread. It sends nothing unless OnBeginCollect succeeds, but the Finally
    ''' block updates the task history in every case.
    ''' </summary>
    Private Sub Collect()
        ' The status stays Completed and is only written to the log after the message is sent.
        Dim status As RunTaskResult = RunTaskResult.Completed
        Try
            If OnBeginCollect() Then
                Dim _reportDetails As ReportProperties
                Dim _ConfigSettings As TaskSettings = Models.TaskSettings.CreateInstance(Launcher.TaskStarter.TaskName, Launcher.TaskStarter.TaskType)
                ' The settings file for this task name and type is copied into the history folder
                ' as settings\Details.XML, and the report is read back from that copy. File.Copy
                ' without an overwrite flag throws if Details.XML already exists; like any failure
                ' here, the Catch logs it and no message is sent.
                Dim _ConfigSettingsPath As String = Launcher.TaskStarter.TaskHistoryPath & "\settings\Details.XML"
                File.Copy(_ConfigSettings.TaskSettingsFile, _ConfigSettingsPath)

                ' Deserialize the Report object
                Dim _Reportsettings As TaskSettings = XmlSerializationManager(Of Models.TaskSettings).Deserialize(_ConfigSettingsPath)
                ' The ReportInfo values are copied onto the new ReportProperties. This includes
                ' the four values passed to the constructor, which are assigned again below.
                If _Reportsettings IsNot Nothing Then
                    ' Prepare the report object.
                    _reportDetails = New ReportProperties(_Reportsettings.ReportInfo.reportName, _Reportsettings.ReportInfo.reportURL, _Reportsettings.ReportInfo.reportuserId, _Reportsettings.ReportInfo.reportUserName)
                    _reportDetails.Url = _Reportsettings.ReportInfo.reportURL
                    _reportDetails.Category = _Reportsettings.ReportInfo.reportCategory
                    _reportDetails.DateRange = _Reportsettings.ReportInfo.ReportdateRange
                    _reportDetails.Days = _Reportsettings.ReportInfo.reportDays
                    _reportDetails.EndDate = _Reportsettings.ReportInfo.reportEndDate
                    _reportDetails.HasDateRange = _Reportsettings.ReportInfo.reportHasDateRange
                    _reportDetails.Name = _Reportsettings.ReportInfo.reportName
                    _reportDetails.Scope = _Reportsettings.ReportInfo.reportScope
                    _reportDetails.StartDate = _Reportsettings.ReportInfo.reportStartDate
                    _reportDetails.UserId = _Reportsettings.ReportInfo.reportuserId
                    _reportDetails.UserName = _Reportsettings.ReportInfo.reportUserName
                    _reportDetails.reportADUsers = _Reportsettings.ReportInfo.reportADUserNames
                    _reportDetails.ADServerName = _Reportsettings.ReportInfo.ADServerName
                    _reportDetails.ListTemplates = _Reportsettings.ReportInfo.ListTemplates
                    _reportDetails.isLastVisitedDateNeeded = _Reportsettings.ReportInfo.IsLastVisitedDateNeeded

                End If
                ' The report goes to the runner together with the first job id from the launcher.
                taskRunner.SendMessage(_reportDetails, Launcher.TaskStarter.JobIds(0))
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationReportsForm", "Collect", status.ToString())
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationReportsForm", "Collect", ex.Message)
        Finally
            ' This runs after success or failure alike, so the task history always receives the
            ' launcher's current status remarks with True as the second argument.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationReportsForm", "Collect", Launcher.TaskStarter.StatusRemarks)
            Launcher.TaskStarter.UpdateTaskHistory(Launcher.TaskStarter.StatusRemarks, True)
        End Try

    End Sub

    Private Sub SetEndTaskEnabled(ByVal bEnabled As Boolean)
        ' Called through setEnabledInvoker so the button changes on the form's thread.
        cmdEndTask.Enabled = bEnabled
    End Sub

    Private Sub ForceEndTask()
        ' Stops the elapsed-time clock before the application exits.
        _indicateElapsedTime.Stop()
        Application.Exit()
    End Sub

    ''' <summary>
    ''' This returns True only when preparation succeeds. An exception is logged and False is
    ''' returned, so Collect skips reading the settings.
    ''' </summary>
    Private Function OnBeginCollect() As Boolean
        Dim returnStatus As Boolean = False
        Try
            ' Each Refresh forces an immediate repaint, so the new title, start time and action
            ' text appear before the slower steps that follow.
            Me.Refresh()

            Me.Text = Launcher.TaskStarter.TaskName + " - GenC2 Task Status"
            lblStartTime.Text = Launcher.TaskStarter.StartTime.ToLongDateString() + " " + Launcher.TaskStarter.StartTime.ToLongTimeString()
            lblStartTime.Refresh()
            OverallProgress.Value = 0
            lblActionName.Text = "Preparing to collect..."
            lblActionName.Refresh()

            ' The history folder must exist before the runner creates its activity persistence in
            ' it and before Collect copies the settings beneath it.
            If Not Directory.Exists(Launcher.TaskStarter.TaskHistoryPath) Then
                Directory.CreateDirectory(Launcher.TaskStarter.TaskHistoryPath)
            End If

            taskRunner.CreateTaskActivityPersistance(Launcher.TaskStarter.TaskHistoryPath)
            ' End Task becomes usable only after preparation has succeeded.
            cmdEndTask.Enabled = True
            returnStatus = True

        Catch xx As Exception
            returnStatus = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationReportsForm", "OnBeginCollect", xx.Message)
        End Try

        Return returnStatus
    End Function

    Private Sub cmdEndTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEndTask.Click
        Close()
    End Sub

    Private Sub btExpander_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btExpander.Click
        ' Expanding adds 55 pixels of height (177 to 232) to reveal the details area; the width
        ' stays 560.
        If _expanded Then
            btExpander.Text = "Show &details"

            Me.Size = New Drawing.Size(560, 177)
            _expanded = False
        Else
            btExpander.Text = "Hide &details"

            Me.Size = New Drawing.Size(560, 232)
            _expanded = True
        End If
    End Sub

    Private Sub BtnTerminateInvocation(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Same steps as ForceEndTask: stop the clock, then exit.
        Me._indicateElapsedTime.Stop()
        Application.Exit()
    End Sub

    Private Function TimeElapsed(ByVal time As TimeSpan) As String
        Dim result As String = String.Empty
        Try

            ' Days come before the dot, and hours, minutes and seconds after it, each padded to
            ' two digits; 1 h 2 min 3 s shows as 00.01:02:03.
            Dim strElapsedTime As String = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", time.Days, time.Hours, time.Minutes, time.Seconds)
            TimeLabel.Text = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", time.Days, time.Hours, time.Minutes, time.Seconds)

            ' Remaining time is elapsed time per progress unit multiplied by the units left. For
            ' example, 30 s elapsed at value 25 of 100 gives 30 / 25 * 75 = 90 s, shown as "About
            ' 1 minute and 30 seconds". At value 0, no estimate is computed and the label keeps
            ' its previous text.
            If OverallProgress.Value = 0 Then
                ' Returning here also avoids dividing by zero in the estimate below.
                Return result
            End If
            Dim estimate As Integer = CInt((time.TotalSeconds / OverallProgress.Value) * (OverallProgress.Maximum - OverallProgress.Value))
            Dim estimatedTimespan As TimeSpan = TimeSpan.FromSeconds(estimate)

            ' This fallback text stays when no branch below applies, which happens when the
            ' estimate rounds to 0 seconds, for example at value 100 of 100. The estimate is whole
            ' seconds, so the last field is always 00, giving 00:00:00:00.
            result = String.Format("{0:D2}:{1:D2}:{2:D2}:{3:D2}", estimatedTimespan.Hours, estimatedTimespan.Minutes, estimatedTimespan.Seconds, estimatedTimespan.Milliseconds)

            ' Only whole hours are used, so minutes are dropped. For
            ' example, 1 h 45 m shows "About 1 hour".
            If estimatedTimespan.TotalHours >= 1 Then
                result = String.Format("About {0}", CalculateHours(CInt(Math.Floor(estimatedTimespan.TotalHours))))
            ElseIf estimatedTimespan.Minutes > 0 And estimatedTimespan.Seconds > 0 Then
                ' Both parts appear only when minutes and seconds are both nonzero; 2 min 0 s
                ' takes the next branch and shows "About 2 minutes " with a trailing space.
                result = String.Format("About {0} and {1}", CalculateMinutes(estimatedTimespan.Minutes), CalculateSeconds(estimatedTimespan.Seconds))
            ElseIf estimatedTimespan.Minutes > 0 Then
                result = String.Format("About {0} ", CalculateMinutes(estimatedTimespan.Minutes))
            ElseIf estimatedTimespan.Seconds > 0 Then
                result = String.Format("About {0} ", CalculateSeconds(estimatedTimespan.Seconds))
            End If

            ' The label is written only when an estimate was computed, because the zero-progress
            ' path returned earlier.
            estimatedTime.Text = result.ToString()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationReportsForm", "TimeElapsed", ex.Message)
        End Try
        ' After an exception, the label keeps its old text and the caller gets whatever result
        ' held at that point.
        Return result
    End Function

    Private Function CalculateSeconds(noOfSeconds As Integer) As String
        Dim result As String = String.Empty
        Try
            ' Zero or negative input returns an empty string.
            If noOfSeconds > 0 Then

                result = String.Format("{0} seconds", noOfSeconds)

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationReportsForm", "CalculateSeconds", ex.Message)
        End Try
        Return result
    End Function

    Private Function CalculateHours(noOfHours As Integer) As String
        Dim result As String = String.Empty
        Try
            If noOfHours > 0 Then
                ' Inside the positive branch this is true only for exactly 1, which takes the
                ' singular form; 3 gives "3 hours".
                If noOfHours <= 1 Then
                    result = String.Format("{0} hour", noOfHours)
                Else
                    result = String.Format("{0} hours", noOfHours)
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationReportsForm", "CalculateHours", ex.Message)
        End Try
        Return result
    End Function

    Private Function CalculateMinutes(noOfMinutes As Integer) As String
        Dim result As String = String.Empty
        Try

            If noOfMinutes > 0 Then
                ' Same rule as CalculateHours: 1 gives "1 minute", 5 gives "5 minutes", and zero
                ' or less gives an empty string.
                If noOfMinutes <= 1 Then
                    result = String.Format("{0} minute", noOfMinutes)
                Else
                    result = String.Format("{0} minutes", noOfMinutes)
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationReportsForm", "CalculateMinutes", ex.Message)
        End Try
        Return result
    End Function

    Private Async Sub ElapsedTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ElapsedTimer.Tick
        ' Each tick refreshes TimeLabel and estimatedTime through TimeElapsed; the returned string
        ' itself is not used.
        Dim strTime As String = Me.TimeElapsed(_indicateElapsedTime.Elapsed)
    End Sub

    Private Async Sub ConfigurationReportsForm_Load(sender As Object, e As EventArgs)
        Try
            ' hubProxy is set and the connection is awaited before TaskStart, so the proxy exists
            ' by the time the runner can raise ScheduleStatus. If the connection fails, the
            ' exception is logged and the task is never started.
            conn = New HubConnection(ServerURI, False)
            hubProxy = conn.CreateHubProxy("MyHub")
            Await conn.Start()
            hubProxy.[On](Of String)("handleReponse", Sub(message) OnResponseReceived(message))
            TaskStart()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationReportsForm", "Load", ex.Message)
        End Try
    End Sub

    Private Async Sub watcher_Changed(ByVal sender As Object, ByVal e As FileSystemEventArgs)
    End Sub

End Class
