' Runs one report-collection task on a background thread inside a small Windows Forms status
' window and relays its progress to a local SignalR hub. On load the form connects to the hub,
' registers a response handler and starts the worker thread. The thread prepares the form and the
' task history folder, copies and deserializes the task settings, builds report properties and
' hands them to the task runner. The runner's event source then raises marquee, progress, cancel,
' history and exit events, and the handlers update the window and forward progress, completion and
' schedule notices through the hub proxy.
Imports Pelvera.Windows.Application.Logging
Imports Microsoft.AspNet.SignalR.Client
Imports Pelvera.SPInsight.Core
Imports System.Threading
Imports Pelvera.SPInsight.Core.ProcessManagement
Imports System.IO
Imports System.Xml
Imports Launcher

Public Class PolicyReportsForm

    ''' <summary>
    ''' Started right after the worker thread starts and stopped in OnCancelled.
    ''' </summary>
    Private sw As New Stopwatch
    Private isExpanded As Boolean = False

    Private msgCount As String

    Private _proxy As IHubProxy
    Private Const ServerURI As String = "http://localhost:8080/signalr"
    Private connection As HubConnection

    ''' <summary>
    ''' Task names that get the web-application wording in the progress label. Matching uses
    ''' Contains on the array, so a name must match an entry exactly, including case.
    ''' </summary>
    Private policyReports As String() = {
            "Content Databases",
            "Managed Metadata Collection",
            "Page Visits",
            "Site Collection Summary",
            "Web Application Summary",
            "Authentication Providers",
            "Site Collection Administrators",
            "Sandboxed Solutions",
            "Site Collection Features",
            "Blocked File Types",
            "SharePoint Designer Settings - Site Collection Level",
            "Site Collection Quotas and Locks",
            "Alternate Access Mappings",
            "Site Collection Workflow Templates",
            "Farm Features",
            "Web Application Features",
            "Web Application User Permissions",
            "Web Part Pages Security",
            "Resource Throttling Settings",
            "Self Service Site Management",
            "SharePoint Designer Settings - Web Application Level",
            "Web Application Use Confirmation and Deletion",
            "Alternate Access Mappings - External Resource",
            "Data Retrieval Settings",
            "Managed Paths",
            "Web Application E-Mail Settings",
            "Web Application General Settings"
    }
    Private totalReportsCount As Integer = 0

    ''' <summary>
    ''' Share of 100 percent that one site represents. It is set once, from the TotalSiteCount of
    ''' the first progress event, and the flag below keeps later events from recomputing it.
    ''' </summary>
    Private percentagePerSite As Double
    Private percentagePerSiteSet As Boolean = False

    Private configurationChangesFileSystemWatcher As New FileSystemWatcher

    Dim taskRunner As ITaskRunner
    ''' <summary>
    ''' Set by the cancel event. From then on, every progress update shows the cancellation message
    ''' instead of site or list details.
    ''' </summary>
    Private cancelTriggered As Boolean = False

    ''' <summary>
    ''' Because the field is WithEvents, assigning it (in the constructor or through
    ''' TaskRunnerEventSource) detaches the Handles methods below from the old source and attaches
    ''' them to the new one.
    ''' </summary>
    Private WithEvents eventSource As TaskRunnerStatusUpdateEventSource

    ''' <summary>
    ''' Created with the form and bound to Collect. A Thread can be started only once, so TaskStart
    ''' must run only once per form instance.
    ''' </summary>
    Dim objThread As New Thread(AddressOf Me.Collect)

    ''' <summary>
    ''' Delegates used with Control.Invoke so that worker-thread events can reach UI members on the
    ''' form's thread.
    ''' </summary>
    Private shutdownCallback As New ShutdownHandler(AddressOf OnCancelled)
    Private endTaskEnabledCallback As New EndTaskEnabledHandler(AddressOf SetCancelEnabledState)

    Private Delegate Sub ProgressStyleHandler(ByVal style As System.Windows.Forms.ProgressBarStyle)

#Region "Constructor"

    Sub New()

        InitializeComponent()
        ' The task runner is built from the values held in TaskStarter, so TaskStarter must be
        ' filled in before this form is constructed.
        taskRunner = New TaskRunnerCore(TaskStarter.TaskName, TaskStarter.TaskType, TaskStarter.UserAccount, TaskStarter.Credentials, TaskStarter.AuthenticationMode, False, TaskStarter.ReportPrefixed, TaskStarter.ReimportTaskSettingsPath)
        eventSource = taskRunner.TaskRunnerEventSource

        ' 560x177 is the collapsed size that btExpander_Click switches back to.
        Me.Size = New Size(560, 177)
        AddHandler Me.Load, AddressOf PolicyReportsForm_Load
    End Sub

#End Region

#Region "SignalR OnResponseReceived"

#Region "Terminate Download"

    'End Task Functionality
    Private Async Function InvokeProxyCMMTerminateDownload() As Task
        ' Sends the hub method name as the first two string arguments, followed by a marker
        ' string, and waits for the hub's reply.
        Await _proxy.Invoke(Of Object)("ProxyCMMTerminateDownload", "ProxyCMMTerminateDownload", "ProxyCMMTerminateDownloadWithArgs")

    End Function

    ''' <summary>
    ''' Receives "handleReponse" messages from the hub, which are registered in
    ''' PolicyReportsForm_Load. It only writes them to the error log.
    ''' </summary>
    Private Function OnResponseReceived(ByVal message As String) As Object
        ErrorLog.ActiveErrorLogWriter.WriteToLog("PolicyReportsForm", "OnResponseReceived", message)
        Return Nothing
    End Function

#End Region

#End Region

#Region "Events"

    Public WriteOnly Property TaskRunnerEventSource As TaskRunnerStatusUpdateEventSource
        Set(ByVal value As TaskRunnerStatusUpdateEventSource)
            eventSource = value
        End Set
    End Property

    Private Sub eventSource_TaskRunnerMarquee(ByVal sender As Object, ByVal enableMarquee As Boolean) Handles eventSource.TaskRunnerMarquee
        If (enableMarquee = True) Then
            ' Invoke runs SetProgress on the thread that owns the progress bar, because the runner
            ' raises this event from its own thread.
            ExportProgress.Invoke(New ProgressStyleHandler(AddressOf SetProgress), System.Windows.Forms.ProgressBarStyle.Marquee)
        Else
            ExportProgress.Invoke(New ProgressStyleHandler(AddressOf SetProgress), System.Windows.Forms.ProgressBarStyle.Blocks)
        End If
    End Sub

    Private Sub eventSource_TaskRunnerExit(ByVal sender As Object, ByVal canExit As Boolean) Handles eventSource.TaskRunnerExit
        If (canExit = True) Then
            ' Application.Exit closes every form and ends the message loops. Exit happens only
            ' when the runner reports that it may.
            Application.Exit()
        End If
    End Sub

    Private Sub eventSource_ScheduleStatusUpdate(sender As Object, e As ScheduleStatusEventArgs) Handles eventSource.ScheduleStatus
        Try
            ' Any failure of the hub call is logged and does not reach the task runner.
            _proxy.Invoke("ScheduleNotificationStatusUpdate")
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Policy Reports", "eventSource_ScheduleStatusUpdate", ex.Message)
        End Try

    End Sub

    Private Sub eventSource_TaskHistoryUpdation(sender As Object, status As String, remarks As String) Handles eventSource.TaskHistoryUpdate
        Try
            TaskStarter.UpdateTaskHistory(status, False)

            ' A VB String compared "= Nothing" is also true for "", so either case is normalized
            ' to an empty string before it goes to the hub.
            If remarks = Nothing Then
                remarks = ""
            End If

            ' Only the "Completed" status tells the hub that the job has finished. Every status is
            ' still recorded in the task history above.
            If status = "Completed" Then
                _proxy.Invoke("ProgressStatusExit", TaskStarter.OriginalTaskName, TaskStarter.TaskName, TaskStarter.TaskType, TaskStarter.JobIds(0), remarks)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "eventSource_TaskHistoryUpdation", ex.Message)
        End Try

    End Sub

#Region "eventSource_TaskRunnerStatusUpdate"

    Private Sub eventSource_TaskRunnerStatusUpdate(sender As Object, e As TaskRunnerStatusUpdateEventArgs) Handles eventSource.TaskRunnerStatusUpdate
        Try
            ' Copies the current culture's number format and sets its decimal digits to 0. The "n"
            ' format then prints counts with group separators and no decimals, so in en-US 1234
            ' shows as "1,234".
            Dim nfi As Globalization.NumberFormatInfo = New Globalization.CultureInfo(Globalization.CultureInfo.CurrentCulture.Name, False).NumberFormat
            nfi.NumberDecimalDigits = 0

            If percentagePerSiteSet = False Then
                ' With Double division, 8 sites gives 12.5 points per site. A first event with
                ' TotalSiteCount of 0 would fix the value at infinity.
                percentagePerSite = 100 / e.TotalSiteCount
                percentagePerSiteSet = True
            End If

            ' Label wording is chosen in this order: cancellation, then a policy report name (web
            ' application count), then a non-empty list name (list and site counts), and otherwise
            ' the site count only.
            If cancelTriggered Then
                lblActionName.Text = "Task canceled by the user. Finishing process... Please wait..."
            ElseIf policyReports.Contains(TaskStarter.TaskName) Then
                lblActionName.Text = "Processing web application (" & e.CurrentSiteCount.ToString("n", nfi) & "/" & e.TotalSiteCount.ToString("n", nfi) & ")  " & vbCrLf & "Retrieving '" & TaskStarter.TaskName & "' information for '" & e.WebTitle & "'"
            ElseIf e.ListName <> "" Then
                lblActionName.Text = "Processing  list (" & e.CurrentListCount.ToString("n", nfi) & "/" & e.TotalListCount.ToString("n", nfi) & ")" & vbCrLf & "Processing site (" & e.CurrentSiteCount.ToString("n", nfi) & "/" & e.TotalSiteCount.ToString("n", nfi) & ")  " & vbCrLf & "Retrieving " & TaskStarter.TaskName & " information for the list '" & e.ListName & "' in '" & e.WebTitle & "'"
            Else
                lblActionName.Text = "Processing site (" & e.CurrentSiteCount.ToString("n", nfi) & "/" & e.TotalSiteCount.ToString("n", nfi) & ")  " & vbCrLf & "Retrieving '" & TaskStarter.TaskName & "' information for '" & e.WebTitle & "'"
            End If

            Dim reportStatus As New Models.ReportProgressViewModel

            reportStatus.jobId = TaskStarter.JobIds(0)
            ' The hub receives the same text shown in the label, so the label must be set before
            ' this point.
            reportStatus.progress = lblActionName.Text
            reportStatus.reportName = TaskStarter.OriginalTaskName
            reportStatus.taskType = TaskStarter.TaskType
            Try
                reportStatus.percentage = percentagePerSite * e.CurrentSiteCount
                ' Convert.ToInt32 rounds halves to even. With 8 sites, site 1 gives 12.5, shown as
                ' "12%", and site 3 gives 37.5, shown as "38%".
                reportStatus.percentageInString = (Convert.ToInt32(reportStatus.percentage)).ToString() + "%"
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerStatusUpdate", "percentage", ex.Message)
            End Try
            ' The progress report is still sent if the percentage step failed. In that case
            ' percentage keeps its default value.
            _proxy.Invoke("ReportProgressStatus", reportStatus)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerStatusUpdate", "Percentage Completed: " & e.PercentageCompleted, ex.Message)
        End Try

    End Sub

#End Region


    Private Sub eventSource_TaskRunnerCancel(ByVal sender As Object, ByVal hasCancelled As Boolean) Handles eventSource.TaskRunnerCancel
        Try
            ' The flag is set before the label so that progress events arriving afterwards keep
            ' the cancellation text.
            cancelTriggered = True
            lblActionName.Text = "Task canceled by the user. Finishing process... Please wait..."
            ' Runs SetCancelEnabledState on the UI thread, so cmdEndTask's enabled state follows
            ' hasCancelled.
            Invoke(endTaskEnabledCallback, hasCancelled)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerCancel", ex.Message)
        End Try
    End Sub

    Private Sub eventSource_TaskRunnerScheduleUserConnection(ByVal sender As Object, ByVal e As TaskRunnerScheduledUserConnectionEventArgs) Handles eventSource.TaskRunnerScheduleUserConnection
        ' Scheduled runs can report a different source account. Recording it in TaskStarter lets
        ' later history entries use that account.
        TaskStarter.UserAccount = e.SourceDomainUserName
        TaskStarter.UpdateTaskHistory(e.Remarks, False)
    End Sub

    Private Sub eventSource_TaskRunnerTransferSize(ByVal sender As Object, ByVal e As TaskRunnerTransferSizeEventArgs) Handles eventSource.TaskRunnerTransferSize

    End Sub

    Private Sub PolicyReportsForm_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub

    Private Sub SetProgress(ByVal style As System.Windows.Forms.ProgressBarStyle)
        ExportProgress.Style = style
    End Sub

#End Region

#Region "Form Load"

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        MyBase.OnShown(e)
    End Sub

#End Region

#Region "Long running actions"

    Private Sub TaskStart()

        Try
            ' The thread is named, given above-normal priority and set to a single-threaded
            ' apartment before Start, because these settings cannot change once it runs.
            ' TrySetApartmentState returns False rather than throwing when it cannot apply.
            objThread.Name = "SPInsightTaskRunnerProcess"
            objThread.Priority = ThreadPriority.AboveNormal
            objThread.TrySetApartmentState(Threading.ApartmentState.STA)
            objThread.Start()

            sw.Start()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PolicyReportsForm", "TaskStart()", ex.Message)
        End Try
    End Sub

    Private Sub Collect()
        ' Starts as ByCancellation. Nothing in this method changes it, so the log line after
        ' SendMessage records that value.
        Dim result As RunTaskResult = RunTaskResult.ByCancellation

        Try

            ' Collection goes ahead only if OnBeginCollect managed to prepare the window, the
            ' history folder and activity persistence.
            If OnBeginCollect() = True Then

                Dim reportProperties As Models.ReportProperties
                Dim Current As Models.TaskSettings = Models.TaskSettings.CreateInstance(TaskStarter.TaskName, TaskStarter.TaskType)

                Dim settings As String = TaskStarter.TaskHistoryPath & "\settings\Details.XML"
                ' Copies the task's settings into this run's history folder and reads the copy
                ' from there. File.Copy without overwrite throws if Details.XML already exists,
                ' and the Catch below then skips SendMessage.
                File.Copy(Current.TaskSettingsFile, settings)

                Dim settingsFile As Models.TaskSettings = XmlSerializationManager(Of Models.TaskSettings).Deserialize(settings)

                ' If deserialization returns Nothing, reportProperties stays unassigned and is
                ' still passed to SendMessage.
                If settingsFile IsNot Nothing Then

                    ' The constructor gets name, URL, user id and user name, and the properties
                    ' below are then copied one by one from ReportInfo.
                    reportProperties = New Models.ReportProperties(settingsFile.ReportInfo.reportName, settingsFile.ReportInfo.reportURL, settingsFile.ReportInfo.reportuserId, settingsFile.ReportInfo.reportUserName)
                    reportProperties.Url = settingsFile.ReportInfo.reportURL
                    reportProperties.Category = settingsFile.ReportInfo.reportCategory
                    reportProperties.DateRange = settingsFile.ReportInfo.ReportdateRange
                    reportProperties.Days = settingsFile.ReportInfo.reportDays
                    reportProperties.EndDate = settingsFile.ReportInfo.reportEndDate
                    reportProperties.HasDateRange = settingsFile.ReportInfo.reportHasDateRange
                    reportProperties.Name = settingsFile.ReportInfo.reportName
                    reportProperties.Scope = settingsFile.ReportInfo.reportScope
                    reportProperties.StartDate = settingsFile.ReportInfo.reportStartDate
                    reportProperties.UserId = settingsFile.ReportInfo.reportuserId
                    reportProperties.UserName = settingsFile.ReportInfo.reportUserName
                    reportProperties.reportADScope = settingsFile.ReportInfo.reportADScope
                    reportProperties.reportADUsers = settingsFile.ReportInfo.reportADUserNames
                    reportProperties.ADServerName = settingsFile.ReportInfo.ADServerName
                    reportProperties.ListTemplates = settingsFile.ReportInfo.ListTemplates
                    reportProperties.isLastVisitedDateNeeded = settingsFile.ReportInfo.IsLastVisitedDateNeeded

                End If

                ' Hands the report definition to the task runner for the first job id. Progress
                ' then arrives through the eventSource handlers.
                taskRunner.SendMessage(reportProperties, TaskStarter.JobIds(0))
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", result.ToString())
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", ex.Message)

        Finally
            ' Runs on success, failure or skip. It logs the status remarks and writes a final
            ' history entry with the True flag.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", TaskStarter.StatusRemarks)
            TaskStarter.UpdateTaskHistory(TaskStarter.StatusRemarks, True)
        End Try

    End Sub

#End Region

#Region "Cancel"

    'Setting timer to elapsed after cancel is pressed
    Private Sub SetCancelEnabledState(ByVal bEnabled As Boolean)
        cmdEndTask.Enabled = bEnabled
    End Sub

    Private Delegate Sub ShutdownHandler()

    Private Delegate Sub EndTaskEnabledHandler(ByVal bEnabled As Boolean)

    ''' <summary>
    ''' Called through shutdownCallback. It stops the elapsed-time stopwatch and then shuts the
    ''' application down.
    ''' </summary>
    Private Sub OnCancelled()

        sw.Stop()

        Application.Exit()

    End Sub

#End Region

#Region "OnBeginCollect"

    Private Function OnBeginCollect() As Boolean
        Dim bResult As Boolean = False
        Try
            ' Called on the worker thread from Collect. Each label is refreshed right after it
            ' changes so that the text appears at once.
            Me.Refresh()
            Me.Text = TaskStarter.TaskName & " - GenC2 Task Status"
            Me.lblStartTime.Text = TaskStarter.StartTime.ToLongDateString & " " & TaskStarter.StartTime.ToLongTimeString
            Me.lblStartTime.Refresh()

            Me.OverallProgress.Value = 0
            Me.lblActionName.Text = "Preparing to collect..."
            Me.lblActionName.Refresh()

            ' The history folder must exist before activity persistence is created in it and
            ' before Collect copies the settings file beneath it.
            If IO.Directory.Exists(TaskStarter.TaskHistoryPath) = False Then IO.Directory.CreateDirectory(TaskStarter.TaskHistoryPath)

            'Initializing ActivityPersistance
            taskRunner.CreateTaskActivityPersistance(TaskStarter.TaskHistoryPath)

            ' The end-task button is enabled only after preparation succeeds. Any exception leaves
            ' the result False, so Collect does nothing more.
            cmdEndTask.Enabled = True
            bResult = True
        Catch ex As Exception
            bResult = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "OnBeginCollect", ex.Message)
        End Try
        Return bResult
    End Function

#End Region

#Region "Clicks"

    Private Sub cmdEndTask_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEndTask.Click
        ' Closing the form is the only step taken here. Cancelling the task itself is reported
        ' back through the TaskRunnerCancel event.
        Me.Close()
    End Sub

    Private Sub btExpander_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btExpander.Click
        Try
            ' Switches between the 177-pixel and 232-pixel heights to hide or show the detail
            ' area. The "&" makes "d" the button's access key.
            If isExpanded = True Then
                Me.btExpander.Text = "Show &details"
                Me.Size = New Size(560, 177)
                isExpanded = False
            Else
                Me.btExpander.Text = "Hide &details"
                Me.Size = New Size(560, 232)
                isExpanded = True
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "btExpander_Click", ex.Message)
        End Try
    End Sub

#End Region

#Region "Time"

    Private Function TimeElapsed(ByVal e As TimeSpan) As String
        Dim TimeRemainingString As String = String.Empty
        Try
            Dim seconds As Integer

            Dim timeLeft As TimeSpan
            Dim ElapsedTime As String

            ' Days.hours:minutes:seconds, each padded to two digits, so 1 day 2 h 3 min 4 s shows
            ' as "01.02:03:04".
            ElapsedTime = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", e.Days, e.Hours, e.Minutes, e.Seconds)
            Me.TimeLabel.Text = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", e.Days, e.Hours, e.Minutes, e.Seconds)

            ' Remaining time is elapsed time per progress unit times the units left. For example,
            ' 50 s at 20 of 100 gives 2.5 × 80 = 200 s. At a progress value of 0 the division is
            ' infinite, CInt throws, and the Catch returns an empty string.
            seconds = CInt((e.TotalSeconds / OverallProgress.Value) * (OverallProgress.Maximum - OverallProgress.Value))
            timeLeft = TimeSpan.FromSeconds(seconds)

            TimeRemainingString = String.Format("{0:D2}:{1:D2}:{2:D2}:{3:D2}", timeLeft.Hours, timeLeft.Minutes, timeLeft.Seconds, timeLeft.Milliseconds)

            ' Whole days are counted as hours. 26 hours shows as "About 26 hours", and 1:45:00
            ' shows as "About 1 hour".
            If timeLeft.Days > 0 OrElse timeLeft.Hours > 0 Then
                TimeRemainingString = String.Format("About {0}", CalculateHours(timeLeft.Days * 24 + timeLeft.Hours))
            ElseIf timeLeft.Minutes > 0 And timeLeft.Seconds > 0 Then
                TimeRemainingString = String.Format("About {0} and {1}", CalculateMinutes(timeLeft.Minutes), CalculateSeconds(timeLeft.Seconds))
            ElseIf timeLeft.Minutes > 0 Then
                TimeRemainingString = String.Format("About {0} ", CalculateMinutes(timeLeft.Minutes))
            ElseIf timeLeft.Seconds > 0 Then
                TimeRemainingString = String.Format("About {0} ", CalculateSeconds(timeLeft.Seconds))
            End If

            estimatedTime.Text = TimeRemainingString.ToString
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TimeElapsed", ex.Message)
        End Try
        Return TimeRemainingString

    End Function

#Region "CalculateSeconds"

    ''' <summary>
    ''' Returns "N seconds" for positive values and an empty string otherwise. There is no singular
    ''' form, so 1 gives "1 seconds".
    ''' </summary>
    Private Function CalculateSeconds(ByVal seconds As Integer) As String
        Dim _seconds As String = String.Empty
        Try
            If seconds > 0 Then
                _seconds = String.Format("{0} seconds", seconds)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateSeconds", ex.Message)
        End Try

        Return _seconds
    End Function

#End Region

#Region "CalculateHours"

    Private Function CalculateHours(ByVal hours As Integer) As String
        Dim _hours As String = String.Empty
        Try
            If hours > 0 Then
                ' Inside the positive check, "<= 1" matches only 1, which gives "1 hour". Zero or
                ' negative values give an empty string.
                If hours <= 1 Then
                    _hours = String.Format("{0} hour", hours)
                Else
                    _hours = String.Format("{0} hours", hours)
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateHours", ex.Message)
        End Try


        Return _hours
    End Function

#End Region

#Region "CalculateMinutes"

    Private Function CalculateMinutes(ByVal minutes As Integer) As String
        Dim _minutes As String = String.Empty
        Try
            If minutes > 0 Then
                ' As with hours, only 1 takes the singular "minute", and values of 0 or less give
                ' an empty string.
                If minutes <= 1 Then
                    _minutes = String.Format("{0} minute", minutes)
                Else
                    _minutes = String.Format("{0} minutes", minutes)
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateMinutes", ex.Message)

        End Try

        Return _minutes
    End Function

#End Region

#End Region

#Region "ElapsedTimer"

    Private Sub ElapsedTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ElapsedTimer.Tick

    End Sub

#End Region
#Region "Form Load"

    Private Async Sub PolicyReportsForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' The second argument turns off sending the default query string. The proxy has to
            ' exist before TaskStart, because runner events invoke it from the worker thread.
            connection = New HubConnection(ServerURI, False)
            _proxy = connection.CreateHubProxy("MyHub")
            ' Awaiting Start lets the form stay responsive while connecting. If the connection
            ' fails, the Catch logs it and TaskStart is never reached, so no collection runs.
            Await connection.Start()
            _proxy.[On](Of String)("handleReponse", Sub(message) OnResponseReceived(message))
            TaskStart()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PolicyReportsForm", "Load", ex.Message)
        End Try
    End Sub
#End Region


#Region "configuration file change"

    Private Async Sub configurationChangesFileSystemWatcher_Changed(sender As Object, e As FileSystemEventArgs)

    End Sub

#End Region

End Class
