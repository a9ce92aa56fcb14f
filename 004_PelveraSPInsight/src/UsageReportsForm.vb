' Shows the progress of one collection task in a small status window and relays that progress to a
' SignalR hub. The constructor builds the task runner from TaskStarter values and binds its event
' source. Load then connects to the hub before it starts a dedicated STA thread. That thread
' prepares the history folder, copies and reloads the task settings, and hands the report
' properties to the runner. Runner events rewrite the status label, turn counts into a percentage
' and push a ReportProgressViewModel through the shared _proxy, which is why the connection must
' exist before the thread starts. The isCanceled flag is shared between the cancel handler and the
' status handlers.
Imports Microsoft.AspNet.SignalR.Client
Imports System.Threading.Tasks
Imports System.ComponentModel
Imports System.Linq
Imports System.Threading
Imports System.IO
Imports Pelvera.Windows.Application.Logging
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.Models
Imports System.Globalization
Imports Launcher

Public Class UsageReportsForm

    ''' <summary>
    ''' Started together with the runner thread in Start and stopped in OnExit.
    ''' </summary>
    Private _timeStarted As Stopwatch = New Stopwatch()
    ''' <summary>
    ''' True while the form is at its expanded height; btExpander_Click flips it on each click.
    ''' </summary>
    Private _collapsed As Boolean = False
    Private _hubName As String = "MyHub"
    Private _proxy As IHubProxy
    Private Const _serverUri As String = "http://localhost:8080/signalr"
    Private _connection As HubConnection
    ''' <summary>
    ''' Task names collected per web application; a TaskName found here switches the status text to
    ''' the web-application wording in taskRunner_TaskRunnerStatusUpdate.
    ''' </summary>
    Dim categoryName() As String = {"Content Databases", "Managed Metadata Collection", "Page Visits", "Site Collection Summary",
                                    "Web Application Summary", "Authentication Providers", "Site Collection Administrators",
                                    "Sandboxed Solutions", "Site Collection Features", "Blocked File Types",
                                    "SharePoint Designer Settings - Site Collection Level", "Site Collection Quotas and Locks",
                                    "Alternate Access Mappings", "Site Collection Workflow Templates", "Farm Features",
                                    "Web Application Features", "Web Application User Permissions", "Web Part Pages Security",
                                    "Resource Throttling Settings", "Self Service Site Management",
                                    "SharePoint Designer Settings - Web Application Level",
                                    "Web Application Use Confirmation and Deletion", "Alternate Access Mappings - External Resource",
                                    "Data Retrieval Settings", "Managed Paths", "Web Application E-Mail Settings",
                                    "Web Application General Settings"}
    Dim currentIndex As Integer = 0
    ''' <summary>
    ''' Percent of the bar that each processed site is worth, fixed from the TotalSiteCount of the
    ''' first status event.
    ''' </summary>
    Dim percentagePerSite As Double
    ''' <summary>
    ''' Set by the first status update so the per-site step in percentagePerSite is computed only
    ''' once.
    ''' </summary>
    Dim percentagePerSiteSet As Boolean = False
    Private fileWatcher As New FileSystemWatcher
    Private taskRunner As ITaskRunner
    ''' <summary>
    ''' Once set by the cancel handler, it overrides every later status text with the cancel
    ''' message.
    ''' </summary>
    Dim isCanceled As Boolean = False


    ''' <summary>
    ''' Bound to StartTaskRunner at construction; a Thread object can be started only once, so Start
    ''' must run only once per form.
    ''' </summary>
    Private taskRunnerThread As New System.Threading.Thread(AddressOf StartTaskRunner)

    Private exitHandler As VoidAction = New VoidAction(AddressOf OnExit)
    ''' <summary>
    ''' Passed to Me.Invoke so the cancel button is changed on the form's own thread.
    ''' </summary>
    Private cancelEnabledSetter As EnableButtonAction = New EnableButtonAction(AddressOf ButtonCancelEnabledSetter)


    Private Delegate Sub VoidAction()

    Private Delegate Sub SetStyleAction(ByVal style As ProgressBarStyle)

    Private Delegate Sub EnableButtonAction(ByVal bEnabled As Boolean)


    ''' <summary>
    ''' Order here matters: the runner must exist before its event source is taken, and the Load
    ''' handler is what later connects to the hub and starts the thread.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        taskRunner = New Core.ProcessManagement.TaskRunnerCore(TaskStarter.TaskName, TaskStarter.TaskType, _
                                                               TaskStarter.UserAccount, _
                                                               TaskStarter.Credentials, TaskStarter.AuthenticationMode, _
                                                               False, TaskStarter.ReportPrefixed, _
                                                               TaskStarter.ReimportTaskSettingsPath)


        ' eventSource is declared WithEvents, so this assignment attaches every Handles
        ' eventSource.* method below to the runner's events.
        eventSource = taskRunner.TaskRunnerEventSource

        ' Collapsed height; btExpander_Click switches between this and the expanded size.
        Me.Size = New Size(560, 177)

        AddHandler Me.Load, AddressOf UsageReportsForm_Load
    End Sub



    ''' <summary>
    ''' Builds the hub connection without the default query string, creates the proxy for the hub
    ''' and waits for the connection before returning, so _proxy is usable once Load continues to
    ''' Start.
    ''' </summary>
    Private Async Function OnConnect() As Task
        _connection = New HubConnection(_serverUri, False)
        _proxy = _connection.CreateHubProxy(_hubName)
        Await _connection.Start()
        ' The handler for hub messages is attached after the connection has started.
        _proxy.[On](Of String)("handleReponse", Sub(message) OnResponseReceived(message))
    End Function

    ''' <summary>
    ''' Hub messages are only written to the error log; nothing in the form reacts to them.
    ''' </summary>
    Private Function OnResponseReceived(message As String) As Object

        ErrorLog.ActiveErrorLogWriter.WriteToLog("UsageReportsForm", "OnResponseReceived", message)
        Return Nothing
    End Function

    Private WithEvents eventSource As TaskRunnerStatusUpdateEventSource

    ''' <summary>
    ''' Assigning a new source detaches the handlers from the old WithEvents source and attaches
    ''' them to the new one.
    ''' </summary>
    Public WriteOnly Property TaskRunnerEventSource() As TaskRunnerStatusUpdateEventSource
        Set(ByVal value As TaskRunnerStatusUpdateEventSource)
            eventSource = value
        End Set
    End Property


    ''' <summary>
    ''' Style changes go through Invoke so the progress bar is touched on the UI thread even when
    ''' the runner raises this from its worker thread.
    ''' </summary>
    Private Sub taskRunner_ProgressMarquee(ByVal sender As Object, ByVal isMarqueeInProgress As Boolean) Handles eventSource.TaskRunnerMarquee
        If (isMarqueeInProgress) Then
            ExportProgress.Invoke(New SetStyleAction(AddressOf SettingExportProgress), ProgressBarStyle.Marquee)
        Else
            ExportProgress.Invoke(New SetStyleAction(AddressOf SettingExportProgress), ProgressBarStyle.Blocks)
        End If
    End Sub

    Private Sub taskRunner_ReportStarted(ByVal sender As Object, ByVal e As ReportStartEventArgs) Handles eventSource.ReportStartEventUpdate

        Try
            ' A new CultureInfo built from the name is writable, unlike CurrentCulture's own
            ' format, so the decimal digits can be zeroed; with "n" this gives grouped whole
            ' numbers such as "1,234" under an en-US culture.
            Dim customCulture As CultureInfo = New CultureInfo(CultureInfo.CurrentCulture.Name, False)
            'Set culture.
            Dim customNumberFormat As NumberFormatInfo = customCulture.NumberFormat
            customNumberFormat.NumberDecimalDigits = 0

            ' The cancel text wins over file progress so the label keeps the cancel message until
            ' the run finishes.
            If (isCanceled) Then
                lblActionName.Text = "Task canceled by the user. Finishing process... Please wait..."
            ElseIf (e.fileName <> "") Then
                lblActionName.Text = ("Processing " + e.fileName + " (" + e.count.ToString("n", customNumberFormat) + " of " + e.totalFileCount.ToString("n", customNumberFormat) + ")..." + vbCrLf + " " + e.logEntriesCount.ToString("n", customNumberFormat) + " log entries processed so far...")
            Else
                lblActionName.Text = "Validating log entries. Please wait..."
            End If

            Dim progress = New ReportProgressViewModel()
            ' Only the first job id is reported; TaskStarter.JobIds must hold at least one entry,
            ' or the outer Catch swallows the failure and nothing is sent.
            progress.jobId = TaskStarter.JobIds(0)
            progress.progress = lblActionName.Text
            progress.reportName = TaskStarter.OriginalTaskName
            progress.taskType = TaskStarter.TaskType
            Try
                ' Share of the log files processed so far.
                progress.percentage = 100.0 * e.count / e.totalFileCount
                progress.percentageInString = Convert.ToInt32(progress.percentage).ToString() & "%"
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerStatusUpdate", "percentage", ex.Message)
            End Try


            ' Any failure here, including a missing proxy, is dropped by the empty outer Catch.
            _proxy.Invoke("ReportProgressStatus", progress)
        Catch ex As Exception
        End Try


    End Sub

    Private Sub taskRunner_TaskRunnerExit(ByVal sender As Object, ByVal parentClosing As Boolean) Handles eventSource.TaskRunnerExit

        ' The application is closed only when the parent is closing; otherwise the event is
        ' ignored.
        If (parentClosing) Then

            Application.Exit()
        End If
    End Sub

    Private Sub taskRunner_TaskHistoryUpdate(ByVal sender As Object, ByVal status As String, ByVal remarks As String) Handles eventSource.TaskHistoryUpdate
        Try
            ' History is written for every status, including the two marker values checked
            ' below.
            TaskStarter.UpdateTaskHistory(status, False)
            ' Comparing a String with Nothing in VB is also true for "", so both end up as ""
            ' before being sent to the hub.
            If (remarks = Nothing) Then
                remarks = ""
            End If
            ' status doubles as a marker here: "Completed" ends the job on the hub and
            ' "StatusUpdate" forwards the remarks as date-range status.
            If (status = "Completed") Then
                ' Sends the original task name, the current task name, type, first job id and
                ' final remarks so the hub can close out this job.
                _proxy.Invoke("ProgressStatusExit", TaskStarter.OriginalTaskName, TaskStarter.TaskName, TaskStarter.TaskType, TaskStarter.JobIds(0), remarks)
            ElseIf (status = "StatusUpdate") Then
                _proxy.Invoke("ReportDateRangeStatus", remarks)
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("UsageReportsForm", "TaskHistoryUpdate", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Forwards the notification to the hub without any event data; hub or proxy errors are
    ''' ignored.
    ''' </summary>
    Private Sub taskRunner_ScheduleStatus(ByVal sender As Object, ByVal e As ScheduleStatusEventArgs) Handles eventSource.ScheduleStatus
        Try
            _proxy.Invoke("ScheduleNotificationStatusUpdate")
        Catch ex As Exception
        End Try

    End Sub


    Private Sub taskRunner_TaskRunnerStatusUpdate(ByVal sender As Object, ByVal e As TaskRunnerStatusUpdateEventArgs) Handles eventSource.TaskRunnerStatusUpdate
        Try
            Dim customCulture As CultureInfo = New CultureInfo(CultureInfo.CurrentCulture.Name, False)
            'Set culture.
            Dim customNumberFormat As NumberFormatInfo = customCulture.NumberFormat
            customNumberFormat.NumberDecimalDigits = 0
            ' Computed only on the first event, so a TotalSiteCount that changes later is not
            ' reflected. Example: 8 sites gives 12.5 per site.
            If (percentagePerSiteSet = False) Then
                percentagePerSite = 100 / e.TotalSiteCount
                percentagePerSiteSet = True
            End If

            ' Branch order decides the text: cancel first, then web-application-level categories,
            ' then per-list progress when a list name is present, else per-site progress.
            If (isCanceled) Then
                lblActionName.Text = "Task canceled by the user. Finishing process... Please wait..."
            ElseIf (categoryName.Contains(TaskStarter.TaskName)) Then
                lblActionName.Text = "Processing web application (" + e.CurrentSiteCount.ToString("n", customNumberFormat) + "/" + e.TotalSiteCount.ToString("n", customNumberFormat) + ")  " + vbCrLf + "Retrieving '" + TaskStarter.TaskName + "' information for '" + e.WebTitle + "'"
            ElseIf e.ListName <> "" Then
                lblActionName.Text = "Processing  list (" + e.CurrentListCount.ToString("n", customNumberFormat) + "/" + e.TotalListCount.ToString("n", customNumberFormat) + ")" + vbCrLf + "Processing site (" + e.CurrentSiteCount.ToString("n", customNumberFormat) + "/" + e.TotalSiteCount.ToString("n", customNumberFormat) + ")  " + vbCrLf + "Retrieving " + TaskStarter.TaskName + " information for the list '" + e.ListName + "' in '" + e.WebTitle + "'"
            Else
                lblActionName.Text = "Processing site (" + e.CurrentSiteCount.ToString("n", customNumberFormat) + "/" + e.TotalSiteCount.ToString("n", customNumberFormat) + ")  " + vbCrLf + "Retrieving '" + TaskStarter.TaskName + "' information for '" + e.WebTitle + "'"
            End If

            Dim progress = New ReportProgressViewModel()
            progress.jobId = TaskStarter.JobIds(0)
            progress.progress = lblActionName.Text
            progress.reportName = TaskStarter.OriginalTaskName
            progress.taskType = TaskStarter.TaskType
            Try

                ' Continuing the 8-site example, site 3 gives 37.5, which Convert.ToInt32 rounds
                ' to even as "38%". A zero site count makes the step Infinity, so the conversion
                ' throws and only the inner Catch logs it.
                progress.percentage = percentagePerSite * e.CurrentSiteCount
                progress.percentageInString = Convert.ToInt32(progress.percentage).ToString() & "%"
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerStatusUpdate", "percentage", ex.Message)
            End Try

            _proxy.Invoke("ReportProgressStatus", progress)
        Catch ex As Exception
            ' Failures before sending, such as an empty JobIds, are logged with the runner's own
            ' PercentageCompleted value.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerStatusUpdate", "Percentage Completed: " & e.PercentageCompleted, ex.Message)
        End Try


    End Sub

    Private Sub taskRunner_TaskRunnerCancel(ByVal sender As Object, ByVal parentClosing As Boolean) Handles eventSource.TaskRunnerCancel
        Try
            ' Set before the label and button change so concurrent status events already use the
            ' cancel text.
            isCanceled = True
            lblActionName.Text = "Task canceled by the user. Finishing process... Please wait..."
            ' parentClosing becomes the button's Enabled value, so the cancel button stays enabled
            ' only when the parent is closing.
            Me.Invoke(cancelEnabledSetter, parentClosing)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerCancel", ex.Message)
        End Try
    End Sub


    Private Sub taskRunner_TaskrunnerScheduleUserConnection(ByVal sender As Object, ByVal e As TaskRunnerScheduledUserConnectionEventArgs) Handles eventSource.TaskRunnerScheduleUserConnection
        ' The runner reports which account the scheduled connection used; it replaces
        ' TaskStarter.UserAccount before the remarks go to the task history.
        TaskStarter.UserAccount = e.SourceDomainUserName
        TaskStarter.UpdateTaskHistory(e.Remarks, False)
    End Sub


    Private Sub taskRunner_TaskRunnerTransferSize(ByVal sender As Object, ByVal e As TaskRunnerTransferSizeEventArgs) Handles eventSource.TaskRunnerTransferSize

    End Sub


    ''' <summary>
    ''' Draws an etched border around the action area. Shrinking by 10 and then inflating by 5 keeps
    ''' the ContainerPanel size but shifts the box 5 pixels up and left: a 400x100 panel at (10,20)
    ''' becomes 400x100 at (5,15).
    ''' </summary>
    Private Sub DrawShadedBox(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Const borderStyle As Border3DStyle = Border3DStyle.Etched
        Dim border As Rectangle = New Rectangle(Me.ActionPanel.Location, Me.ContainerPanel.Size)
        border.Width -= 10
        border.Height -= 10
        border.Inflate(5, 5)
        ControlPaint.DrawBorder3D(g, border, borderStyle)

    End Sub

    Private Sub SettingExportProgress(ByVal style As ProgressBarStyle)
        Me.ExportProgress.Style = style
    End Sub


    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        MyBase.OnShown(e)
    End Sub

    ''' <summary>
    ''' Runs after the hub connection is up. The thread settings must be applied before Start,
    ''' because TrySetApartmentState has no effect once the thread is running.
    ''' </summary>
    Private Sub Start()
        Try
            taskRunnerThread.Name = "SPInsightTaskRunnerProcess"
            taskRunnerThread.Priority = ThreadPriority.AboveNormal
            taskRunnerThread.TrySetApartmentState(ApartmentState.STA)
            taskRunnerThread.Start()
            _timeStarted.Start()
        Catch ex As Exception
            ' Failures to start are logged under the OnShown label.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("UsageReportsForm", "OnShown", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Body of the runner thread. The Finally block writes the closing history entry whether
    ''' preparation failed, settings loading threw or the message was sent.
    ''' </summary>
    Private Sub StartTaskRunner()

        Dim taskResult As RunTaskResult = RunTaskResult.Incomplete
        Try

            ' OnBeginCollect returns False after logging its own error, in which case nothing is
            ' sent to the runner.
            If OnBeginCollect() = True Then

                Dim taskOptions As TaskSettings
                Dim reportSettings As ReportProperties
                taskOptions = TaskSettings.CreateInstance(TaskStarter.TaskName, TaskStarter.TaskType)
                Dim taskSettingsFileName As String
                taskSettingsFileName = TaskStarter.TaskHistoryPath & "\settings\Details.XML"
                ' File.Copy does not overwrite, so an existing Details.XML raises an IOException
                ' that ends in the Catch below without sending anything.
                File.Copy(taskOptions.TaskSettingsFile, taskSettingsFileName)
                ' The copied file in the history folder, not the original, is the one deserialized
                ' and used for the report settings.
                Dim loadtaskOptions As TaskSettings = XmlSerializationManager(Of TaskSettings).Deserialize(taskSettingsFileName)


                ' If deserialization yields Nothing, reportSettings is never assigned and
                ' SendMessage receives Nothing.
                If (loadtaskOptions IsNot Nothing) Then


                    ' The constructor already takes name, URL, user id and user name; the
                    ' assignments below fill the remaining report options from the same
                    ' ReportInfo.
                    reportSettings = New ReportProperties(loadtaskOptions.ReportInfo.reportName, _
                                                          loadtaskOptions.ReportInfo.reportURL, _
                                                          loadtaskOptions.ReportInfo.reportuserId, _
                                                          loadtaskOptions.ReportInfo.reportUserName)
                    reportSettings.Url = loadtaskOptions.ReportInfo.reportURL
                    reportSettings.Category = loadtaskOptions.ReportInfo.reportCategory
                    reportSettings.DateRange = loadtaskOptions.ReportInfo.ReportdateRange
                    reportSettings.Days = loadtaskOptions.ReportInfo.reportDays
                    reportSettings.EndDate = loadtaskOptions.ReportInfo.reportEndDate
                    reportSettings.HasDateRange = loadtaskOptions.ReportInfo.reportHasDateRange
                    reportSettings.Name = loadtaskOptions.ReportInfo.reportName
                    reportSettings.Scope = loadtaskOptions.ReportInfo.reportScope
                    reportSettings.StartDate = loadtaskOptions.ReportInfo.reportStartDate
                    reportSettings.UserId = loadtaskOptions.ReportInfo.reportuserId
                    reportSettings.UserName = loadtaskOptions.ReportInfo.reportUserName
                    reportSettings.reportADUsers = loadtaskOptions.ReportInfo.reportADUserNames
                    reportSettings.ADServerName = loadtaskOptions.ReportInfo.ADServerName
                    reportSettings.ListTemplates = loadtaskOptions.ReportInfo.ListTemplates
                    reportSettings.isLastVisitedDateNeeded = loadtaskOptions.ReportInfo.IsLastVisitedDateNeeded

                End If

                ' Hands the report settings and the first job id to the runner; progress then
                ' arrives through the event handlers above.
                taskRunner.SendMessage(reportSettings, TaskStarter.JobIds(0))
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", taskResult.ToString)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", ex.Message)
        Finally
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", TaskStarter.StatusRemarks)
            'History End
            TaskStarter.UpdateTaskHistory(TaskStarter.StatusRemarks, True)
        End Try

    End Sub


    Private Sub ButtonCancelEnabledSetter(ByVal bEnabled As Boolean)
        Me.cmdEndTask.Enabled = bEnabled
    End Sub

    Private Sub OnExit()
        _timeStarted.Stop()
        Application.Exit()
    End Sub


    ''' <summary>
    ''' Resets the visible status and prepares the task history folder plus the runner's activity
    ''' persistence there; the cancel button is enabled only when all of that succeeds.
    ''' </summary>
    Private Function OnBeginCollect() As Boolean

        Dim bReturn As Boolean = False


        Try

            Me.Refresh()
            Me.Text = TaskStarter.TaskName + " - GenC2 Task Status"
            lblStartTime.Text = TaskStarter.StartTime.ToLongDateString() & " " & TaskStarter.StartTime.ToLongTimeString()
            lblStartTime.Refresh()
            OverallProgress.Value = 0
            lblActionName.Text = "Preparing to collect..."
            lblActionName.Refresh()

            ' The settings copy in StartTaskRunner writes below this path, so the folder is
            ' created before any copy is attempted.
            If Not System.IO.Directory.Exists(TaskStarter.TaskHistoryPath) Then
                System.IO.Directory.CreateDirectory(TaskStarter.TaskHistoryPath)
            End If

            taskRunner.CreateTaskActivityPersistance(TaskStarter.TaskHistoryPath)

            Me.cmdEndTask.Enabled = True
            bReturn = True

        Catch ex As Exception
            ' Any failure yields False, which makes StartTaskRunner skip the settings copy and the
            ' runner message.
            bReturn = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "OnBeginCollect", ex.Message)
        End Try

        Return bReturn


    End Function

    Private Sub cmdEndTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEndTask.Click

        ' Closing the form is the only action of the end-task button here.
        Me.Close()
    End Sub

    Private Sub btExpander_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btExpander.Click
        Try

            ' _collapsed True means the form is currently expanded, so the first click from the
            ' constructor's 177-pixel height goes to 232.
            If _collapsed Then
                ' Show collapsed form
                btExpander.Text = "Show &details"

                Me.Size = New Size(560, 177)

                _collapsed = False
            Else
                ' Show expanded form
                btExpander.Text = "Hide &details"

                Me.Size = New Size(560, 232)

                _collapsed = True
            End If


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "btExpander_Click", ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Shows elapsed time and estimates the rest from the bar's rate. Example: 120 s elapsed at
    ''' value 40 of 100 gives 120/40*60 = 180 s, so Minutes is 3 and Seconds 0, and the text is
    ''' "About 3 minutes ".
    ''' </summary>
    Private Function TimeElapsed(ByVal elapsedTime As TimeSpan) As String

        Dim result As String = String.Empty

        Try
            Dim sTimeElapsed As String = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", elapsedTime.Days, elapsedTime.Hours, elapsedTime.Minutes, elapsedTime.Seconds)
            TimeLabel.Text = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", elapsedTime.Days, elapsedTime.Hours, elapsedTime.Minutes, elapsedTime.Seconds)
            ' With a bar value of 0, the Double division gives Infinity and CInt throws; the Catch
            ' logs it and the method returns an empty string after the elapsed label has already
            ' been set.
            Dim remainingSec As Integer = CInt((elapsedTime.TotalSeconds / OverallProgress.Value) * (OverallProgress.Maximum - OverallProgress.Value))
            Dim newTimeSpan As TimeSpan = TimeSpan.FromSeconds(remainingSec)

            ' Fallback text in hours:minutes:seconds:milliseconds form, kept only when the
            ' estimate has no whole hours, minutes or seconds, for example "00:00:00:00".
            Dim sTimeRemaining As String = String.Format("{0:D2}:{1:D2}:{2:D2}:{3:D2}", newTimeSpan.Hours, newTimeSpan.Minutes, newTimeSpan.Seconds, newTimeSpan.Milliseconds)
            result = sTimeRemaining

            ' Only the Hours component is read, so whole days in the estimate are not counted and
            ' smaller units are dropped once any hour is present.
            If newTimeSpan.Hours > 0 Then
                result = String.Format("About {0}", CalculateHours(newTimeSpan.Hours))
            ElseIf newTimeSpan.Minutes > 0 And newTimeSpan.Seconds > 0 Then
                result = String.Format("About {0} and {1}", CalculateMinutes(newTimeSpan.Minutes), CalculateSeconds(newTimeSpan.Seconds))
            ElseIf newTimeSpan.Minutes > 0 Then
                result = String.Format("About {0} ", CalculateMinutes(newTimeSpan.Minutes))
            ElseIf newTimeSpan.Seconds > 0 Then
                result = String.Format("About {0} ", CalculateSeconds(newTimeSpan.Seconds))
            End If

            estimatedTime.Text = result.ToString()

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TimeElapsed", ex.Message)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns an empty string for zero or negative values, so callers get no text for an absent
    ''' unit.
    ''' </summary>
    Private Function CalculateSeconds(ByVal seconds As Integer) As String

        Dim result As String = String.Empty

        Try

            If seconds > 0 Then

                result = String.Format("{0} seconds", seconds)

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateSeconds", ex.Message)
        End Try

        Return result

    End Function


    Private Function CalculateHours(ByVal hours As Integer) As String

        Dim result As String = String.Empty

        Try

            If hours > 0 Then

                ' Inside the positive check this is true only for exactly 1, which selects the
                ' singular word; zero or negative input returns an empty string.
                If hours <= 1 Then

                    result = String.Format("{0} hour", hours)

                Else

                    result = String.Format("{0} hours", hours)

                End If

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateHours", ex.Message)
        End Try

        Return result

    End Function

    Private Function CalculateMinutes(ByVal minutes As Integer) As String

        Dim result As String = String.Empty

        Try

            If minutes > 0 Then

                ' Same rule as CalculateHours: exactly 1 gives "1 minute", larger values the
                ' plural, and zero or negative an empty string.
                If minutes <= 1 Then

                    result = String.Format("{0} minute", minutes)

                Else

                    result = String.Format("{0} minutes", minutes)

                End If

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateMinutes", ex.Message)
        End Try

        Return result

    End Function


    Private Sub ElapsedTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ElapsedTimer.Tick

    End Sub


    ''' <summary>
    ''' Awaiting the connection first ensures _proxy exists before Start launches the thread whose
    ''' events call it; a connection failure is logged and the task thread is never started.
    ''' </summary>
    Private Async Sub UsageReportsForm_Load(sender As Object, e As System.EventArgs)
        Try
            Await OnConnect()
            Start()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("UsageReportsForm", "Load", ex.Message)
        End Try

    End Sub


    Private Async Sub Directory_Watcher(sender As Object, e As System.IO.FileSystemEventArgs)

    End Sub

End Class
