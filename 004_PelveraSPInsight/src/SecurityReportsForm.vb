' Runs one report-collection task behind a small progress window and relays its progress to a
' local SignalR hub. The constructor builds the task runner from the shared TaskStarter values,
' and Load connects to the hub before it starts a dedicated STA thread that runs Collect. Collect
' prepares the task history folder and reads a copied settings file into ReportProperties. For the
' two directory-user reports it first writes each user found in the directory into a report table,
' and then hands the properties to the runner. The runner's events return through the WithEvents
' event source, and their handlers rewrite the status label and push progress, completion and
' schedule notices to the hub through m_hubproxy, which must be connected before the thread
' starts.
Imports System.Globalization
Imports System.Threading
Imports System.IO
Imports System.Linq
Imports System.DirectoryServices
Imports Pelvera.Windows.Application.Logging
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.ProcessManagement
Imports Pelvera.SPInsight.Core.Models
Imports Pelvera.SPInsight.Core.Models.DataModels
Imports System.Data.SqlClient
Imports Microsoft.AspNet.SignalR.Client
Imports Launcher



Public Class SecurityReportsForm

    ''' <summary>
    '''  instance of stopwatch to get the elapsed time taken to display Elapsed time in the window
    ''' </summary>
    Private _stopwatch As New Stopwatch
    '''<summary>
    '''boolean value to check whether details control is expanded
    '''</summary>
    Dim expanded As Boolean = False
    '''<summary>
    '''Name of the report being generated
    '''</summary>
    Dim taskName As String
    ''' <summary>
    ''' Hub proxy that provides access to the signalR hub functionalities
    ''' </summary>
    Dim m_hubproxy As IHubProxy

    ''' <summary>
    ''' Signal R host connection
    ''' </summary>
    Const hostUrl As String = "http://localhost:8080/signalr"
    ''' <summary>
    ''' Opened in StartCollection against hostUrl with the default URL query handling turned off,
    ''' and kept for the life of the form so the hub proxy stays usable.
    ''' </summary>
    Dim connection As HubConnection
    Dim siteUsers As New Dictionary(Of String, Pelvera.SharePoint.Remoting.SPUser)

#Region "Stored Procedure"

    ''' <summary>
    ''' Replaced by a freshly loaded instance every time GetDeletedDisabledUserDetailsFromAD runs,
    ''' so this initial value is only read if that method fails before assigning it.
    ''' </summary>
    Dim _directorySetting As New DirectorySettings()
#End Region

   
    ''' <summary>
    ''' Builds the runner entirely from the static TaskStarter values, so TaskStarter must be filled
    ''' in before this form is created.
    ''' </summary>
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        'Create a task runner engine
        m_taskRunner = New TaskRunnerCore(TaskStarter.TaskName, TaskStarter.TaskType, TaskStarter.UserAccount, TaskStarter.Credentials, TaskStarter.AuthenticationMode, False, TaskStarter.ReportPrefixed, TaskStarter.ReimportTaskSettingsPath)
        'Associate the TaskRunnerEventSource with the task runner
        eventSource = m_taskRunner.TaskRunnerEventSource
        ' Starts in the collapsed size, which is the same size btExpander_Click restores when the
        ' details are hidden.
        Me.Size = New System.Drawing.Size(560, 177)
        ' Collection is started from Load and not from the designer, so showing a new instance of
        ' the form always starts a new run.
        AddHandler Load, AddressOf SecurityReportsForm_Load
    End Sub
    ''' <summary>
    ''' Created in the constructor and used by OnBeginCollect to set up activity persistence and by
    ''' Collect to submit the report.
    ''' </summary>
    Dim m_taskRunner As ITaskRunner
    ''' <summary>
    ''' Holds the list of report types
    ''' </summary>
    ''' <remarks></remarks>
    Dim reportTypes As String() = New String() {"Content Databases", "Managed Metadata Collection", "Page Visits", "Site Collection Summary",
    "Web Application Summary", "Authentication Providers", "Site Collection Administrators", "Sandboxed Solutions", "Site Collection Features", "Blocked File Types", "SharePoint Designer Settings - Site Collection Level", "Site Collection Quotas and Locks", "Alternate Access Mappings",
    "Site Collection Workflow Templates", "Farm Features", "Web Application Features", "Web Application User Permissions", "Web Part Pages Security", "Resource Throttling Settings", "Self Service Site Management", "SharePoint Designer Settings - Web Application Level", "Web Application Use Confirmation and Deletion",
                                       "Alternate Access Mappings - External Resource", "Data Retrieval Settings", "Managed Paths", "Web Application E-Mail Settings", "Web Application General Settings"}
    Dim filesAvailable As Integer = 0
    ''' <summary>
    ''' Lets a runner event raised off the UI thread change the progress bar style through
    ''' Control.Invoke.
    ''' </summary>
    Delegate Sub ProgressStyleHandler(ByVal style As ProgressBarStyle)
    ''' <summary>
    ''' Share of 100 percent that one finished site represents, fixed from the total site count of
    ''' the first status update only.
    ''' </summary>
    Dim percentagePerSite As Double
    Dim percentagePerSiteSet As Boolean = False
    ' Set the file system watcher to monitor this buffer table
    Dim dbWatcher As New FileSystemWatcher()
    ''' <summary>
    ''' An Async Sub is used only because Load handlers must be Subs; StartCollection catches its
    ''' own exceptions, so nothing escapes here.
    ''' </summary>
    Private Async Sub SecurityReportsForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Await StartCollection()
    End Sub
    ''' <summary>
    ''' Connects to the desktop app's hub, then starts the collection thread.
    ''' </summary>
    Private Async Function StartCollection() As Task
        Try
            ' The collection thread is started only after the hub connection succeeds; if any step
            ' in this block throws, the error is logged and no collection runs.
            connection = New HubConnection(hostUrl, False)
            m_hubproxy = connection.CreateHubProxy("MyHub")
            Await connection.Start()
            ' Registers the listener for hub messages named "handleReponse" (spelled as the hub
            ' uses it); each message is only written to the error log.
            m_hubproxy.[On](Of String)("handleReponse", Sub(message) m_hubproxy_Response_Received(message))
            TaskStart()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SecurityReportsForm", "StartCollection", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing to satisfy the lambda signature; no caller uses the value.
    ''' </summary>
    Private Function m_hubproxy_Response_Received(errorMsg As String) As Object
        ErrorLog.ActiveErrorLogWriter.WriteToLog("SecurityReportsForm", "OnResponseReceived", errorMsg)

        Return Nothing
    End Function
    ''' <summary>
    ''' Retrieve information on the progress of the collection and update the UI
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Dim WithEvents eventSource As TaskRunnerStatusUpdateEventSource

    ''' <summary>
    ''' Because eventSource is WithEvents, assigning a new source here moves all Handles eventSource
    ''' handlers from the old source to the new one.
    ''' </summary>
    Public WriteOnly Property TaskRunnerEventSource As TaskRunnerStatusUpdateEventSource
        Set(value As TaskRunnerStatusUpdateEventSource)
            eventSource = value
        End Set
    End Property

    ''' <summary>
    ''' Runner events can arrive on the collection thread, so the style change is marshalled to the
    ''' UI thread with Invoke. True selects marquee for work of unknown length, and False returns to
    ''' block style.
    ''' </summary>
    Private Sub eventSource_TaskRunnerMarquee(ByVal sender As Object, ByVal e As Boolean) Handles eventSource.TaskRunnerMarquee
        If e Then
            'set the style of export progress to marquee
            ExportProgress.Invoke(New ProgressStyleHandler(AddressOf SetProgressStyle), ProgressBarStyle.Marquee)
        Else
            'set the style of export progress to default
            ExportProgress.Invoke(New ProgressStyleHandler(AddressOf SetProgressStyle), ProgressBarStyle.Blocks)
        End If
    End Sub
    'End of code to update progress bar

    ''' <summary>
    ''' Close the form after export has been completed and update the overall progress bar
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub eventSource_TaskRunnerExit(ByVal sender As Object, ByVal e As Boolean) Handles eventSource.TaskRunnerExit

        ' Only a True argument ends the process; False leaves the window open.
        If e Then
            Application.Exit()
        End If

    End Sub
    'End of code to close the form after export.
    Private Sub eventSource_ScheduleStatus(ByVal sender As Object, ByVal e As ScheduleStatusEventArgs) Handles eventSource.ScheduleStatus
        Try
            ' Tells the hub that the schedule state changed. A hub failure is logged so the runner
            ' raising the event is not interrupted.
            m_hubproxy.Invoke("ScheduleNotificationStatusUpdate")
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Security Reports", "eventSource_ScheduleStatusUpdate", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Every update is written to task history as not final. Only the "Completed" update is also
    ''' sent to the hub, with the first job id and the message.
    ''' </summary>
    Private Sub eventSource_TaskHistoryUpdate(ByVal sender As System.Object, ByVal UpdateID As String, ByVal ProgressMessage As String) Handles eventSource.TaskHistoryUpdate
        Try
            TaskStarter.UpdateTaskHistory(UpdateID, False)
            ' In VB a Nothing string compares equal to Nothing and to "", so both become "" before
            ' the message is sent to the hub.
            If ProgressMessage = Nothing Then
                ProgressMessage = ""
            End If
            If UpdateID = "Completed" Then
                m_hubproxy.Invoke("ProgressStatusExit", TaskStarter.OriginalTaskName, TaskStarter.TaskName, TaskStarter.TaskType, TaskStarter.JobIds(0), ProgressMessage)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Security Reports", "eventSource_TaskHistoryUpdation", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Picks the label text by priority: cancellation first, then the web-application report types,
    ''' then list-level progress when a list name is present, then plain site progress. The same
    ''' text is then pushed to the hub.
    ''' </summary>
    Private Sub eventSource_TaskRunnerStatusUpdate(ByVal sender As Object, ByVal e As TaskRunnerStatusUpdateEventArgs) Handles eventSource.TaskRunnerStatusUpdate
        Try
            'Update the status text.
            Dim nfi As NumberFormatInfo = New CultureInfo(CultureInfo.CurrentCulture.Name, False).NumberFormat
            nfi.NumberDecimalDigits = 0
            ' The per-site share is fixed on the first update. For example, a first update with 4
            ' total sites gives 25, so later totals are ignored.
            If Not percentagePerSiteSet Then
                percentagePerSite = 100 / e.TotalSiteCount
                percentagePerSiteSet = True
            End If
            ' Once cancel has been requested, the cancel text replaces every later progress label,
            ' so the user keeps seeing that the run is finishing.
            If isCanceled Then
                lblActionName.Text = "Task canceled by the user. Finishing process... Please wait..."
            ElseIf reportTypes.Contains(TaskStarter.TaskName) Then
                lblActionName.Text = "Processing web application (" & e.CurrentSiteCount.ToString("n", nfi) & "/" & e.TotalSiteCount.ToString("n", nfi) & ")  " & ControlChars.NewLine & "Retrieving '" & TaskStarter.TaskName & "' information for '" & e.WebTitle & "'"
            ElseIf e.ListName <> "" Then
                lblActionName.Text = "Processing  list (" & e.CurrentListCount.ToString("n", nfi) & "/" & e.TotalListCount.ToString("n", nfi) & ")" & ControlChars.NewLine & "Processing site (" & e.CurrentSiteCount.ToString("n", nfi) & "/" & e.TotalSiteCount.ToString("n", nfi) & ")  " & ControlChars.NewLine & "Retrieving " & TaskStarter.TaskName & " information for the list '" & e.ListName & "' in '" & e.WebTitle & "'"
            Else
                lblActionName.Text = "Processing site (" & e.CurrentSiteCount.ToString("n", nfi) & "/" & e.TotalSiteCount.ToString("n", nfi) & ")  " & ControlChars.NewLine & "Retrieving '" & TaskStarter.TaskName & "' information for '" & e.WebTitle & "'"
            End If

            Dim progressStatusUpdate As New ReportProgressViewModel
            progressStatusUpdate.jobId = TaskStarter.JobIds(0)
            progressStatusUpdate.progress = lblActionName.Text
            progressStatusUpdate.reportName = TaskStarter.OriginalTaskName
            progressStatusUpdate.taskType = TaskStarter.TaskType
            ' This inner Try lets a failed percentage calculation still send the label text to the
            ' hub without a percentage.
            Try
                ' Progress is the share multiplied by the current site count. With 8 sites (12.5
                ' each), site 3 gives 37.5, and Convert.ToInt32 rounds that half to the even 38,
                ' giving "38%".
                progressStatusUpdate.percentage = percentagePerSite * e.CurrentSiteCount
                progressStatusUpdate.percentageInString = Convert.ToInt32(progressStatusUpdate.percentage).ToString() + "%"
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerStatusUpdate", "percentage", ex.Message)
            End Try

            m_hubproxy.Invoke("ReportProgressStatus", progressStatusUpdate)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Security Reports", "TaskRunnerStatusUpdate", "Percentage Completed: " & e.PercentageCompleted, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Set only by the cancel handler and read by the status handler, so it stays True for the rest
    ''' of the run.
    ''' </summary>
    Private isCanceled As Boolean = False


    ''' <summary>
    ''' Marks the run as cancelled, shows the cancel text, and then passes e through Invoke to
    ''' OnSetProgressEnabled, which enables or disables the end-task button.
    ''' </summary>
    Private Sub eventSource_TaskRunnerCancel(ByVal sender As Object, ByVal e As Boolean) Handles eventSource.TaskRunnerCancel
        Try
            isCanceled = True
            lblActionName.Text = "Task canceled by the user. Finishing process... Please wait..."
            Me.Invoke(setProgressEnabledCallback, e)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "TaskRunnerCancel", ex.Message)
        End Try
    End Sub
    'Global management
    Private Sub eventSource_TaskRunnerScheduledUserConnection(ByVal sender As Object, ByVal e As TaskRunnerScheduledUserConnectionEventArgs) Handles eventSource.TaskRunnerScheduleUserConnection
        ' A scheduled connection switches the shared user account to the source domain user before
        ' the remarks are written to task history.
        TaskStarter.UserAccount = e.SourceDomainUserName
        TaskStarter.UpdateTaskHistory(e.Remarks, False)
    End Sub
    ''' <summary>
    ''' The handler must exist because Handles binds it, but transfer size has no use in report
    ''' exports.
    ''' </summary>
    Private Sub eventSource_TaskRunnerTransferSize(ByVal sender As Object, ByVal e As TaskRunnerTransferSizeEventArgs) Handles eventSource.TaskRunnerTransferSize
        'Do nothing as report exports do not require transfer size calculation
    End Sub
    Private Sub listReportCategoryTree_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        'Do nothing
    End Sub
    Private Sub SetProgressStyle(style As ProgressBarStyle)
        ExportProgress.Style = style 'set progress bar style
    End Sub

    ''' <summary>
    ''' The work is started from Load, not from Shown.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        ' Only calls the base class; starting work here as well as in Load would start the
        ' collection thread twice.
        MyBase.OnShown(e)
    End Sub
    ''' <summary>
    ''' collect details
    ''' </summary>
    ''' <remarks></remarks>
    Private _collectThread As New Thread(AddressOf Collect)
    ''' <summary>
    ''' Both delegates are built once with the form and reused whenever the collection thread needs
    ''' Invoke to close the form or toggle the end-task button.
    ''' </summary>
    Dim closeFormCallback As New ShutdownHandler(AddressOf OnCloseForm)
    Dim setProgressEnabledCallback As New EndTaskEnableHandler(AddressOf OnSetProgressEnabled)
    ''' <summary>
    ''' The thread object is created once with the form, and a Thread can be started only once. A
    ''' second call in the same form instance would throw and only be logged.
    ''' </summary>
    Private Sub TaskStart()
        Try
            'force execution to Sta thread
            _collectThread.Name = "SPInsightTaskRunnerProcess"

            ' The apartment state must be set before Start, because it cannot be changed after the
            ' thread is running.
            _collectThread.Priority = ThreadPriority.AboveNormal
            _collectThread.TrySetApartmentState(ApartmentState.STA)
            _collectThread.Start()
            'Start the stop watch
            _stopwatch.Start()

        Catch ex As Exception
            'handle actual errors
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SecurityReportsForm", "TaskStart()", ex.Message)
        End Try
    End Sub
    '''<summary>
    ''' Runs the report collection.
    ''' </summary>
    Private Sub Collect()
        ' Keeps the starting value Completed and is only written to the log. Success or failure is
        ' reported through TaskStarter.StatusRemarks instead.
        Dim status As RunTaskResult = RunTaskResult.Completed
        Try
            ' Does nothing more when setup fails, but the Finally block still records the final
            ' task history.
            If OnBeginCollect() Then


                Dim taskSettingsObject As TaskSettings = TaskSettings.CreateInstance(TaskStarter.TaskName, TaskStarter.TaskType)
                Dim taskSettingsObjectFilePath As String = TaskStarter.TaskHistoryPath & "\settings\Details.XML"
                ' Copies the task's settings into the history folder's settings subfolder.
                ' File.Copy without overwrite throws if Details.XML already exists, and that
                ' exception ends Collect through the outer Catch.
                File.Copy(taskSettingsObject.TaskSettingsFile, taskSettingsObjectFilePath)
                ' Reads the settings back from the copy, so this run uses the snapshot kept with
                ' its history even if the source file changes later.
                Dim loadedSettings As TaskSettings = XmlSerializationManager(Of TaskSettings).Deserialize(taskSettingsObjectFilePath)
                Dim reportProperties As ReportProperties = Nothing
                If loadedSettings IsNot Nothing Then
                    ' Maps the stored ReportInfo fields one by one onto ReportProperties. Some
                    ' fields, such as Url, Name, UserId and UserName, are passed to the
                    ' constructor and then assigned again.
                    reportProperties = New ReportProperties(loadedSettings.ReportInfo.reportName, loadedSettings.ReportInfo.reportURL, loadedSettings.ReportInfo.reportuserId, loadedSettings.ReportInfo.reportUserName)
                    reportProperties.Url = loadedSettings.ReportInfo.reportURL
                    reportProperties.Category = loadedSettings.ReportInfo.reportCategory
                    reportProperties.DateRange = loadedSettings.ReportInfo.reportHasDateRange
                    reportProperties.Days = loadedSettings.ReportInfo.reportDays
                    reportProperties.EndDate = loadedSettings.ReportInfo.reportEndDate
                    reportProperties.HasDateRange = loadedSettings.ReportInfo.reportHasDateRange
                    reportProperties.Name = loadedSettings.ReportInfo.reportName
                    reportProperties.Scope = loadedSettings.ReportInfo.reportScope
                    reportProperties.StartDate = loadedSettings.ReportInfo.reportStartDate
                    reportProperties.UserId = loadedSettings.ReportInfo.reportuserId
                    reportProperties.UserName = loadedSettings.ReportInfo.reportUserName
                    reportProperties.reportADScope = loadedSettings.ReportInfo.reportADScope
                    reportProperties.reportADUsers = loadedSettings.ReportInfo.reportADUserNames
                    reportProperties.ADServerName = loadedSettings.ReportInfo.ADServerName
                    reportProperties.ListTemplates = loadedSettings.ReportInfo.ListTemplates
                    reportProperties.isLastVisitedDateNeeded = loadedSettings.ReportInfo.IsLastVisitedDateNeeded
                End If
                ' The two directory-user reports first fill their report tables from the directory
                ' in this thread, before the runner is asked to produce the report.
                If (reportProperties.Name = "Deleted Users in AD") Or (reportProperties.Name = "Disabled Users in AD") Then
                    GetDeletedDisabledUserDetailsFromAD(taskSettingsObject)
                End If
                ' Submits the report to the runner under the first job id, and the runner's
                ' progress then comes back through the eventSource handlers.
                m_taskRunner.SendMessage(reportProperties, TaskStarter.JobIds(0))
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "Collect", status.ToString())
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Security Reports", "Collect", ex.Message)
        Finally
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Security Reports", "Collect", TaskStarter.StatusRemarks)

            TaskStarter.UpdateTaskHistory(TaskStarter.StatusRemarks, True)
        End Try
    End Sub
    'End of code to call doCollect method in a separate thread

    ''' <summary>
    ''' Enable or disable the progress control based on the parameter
    ''' </summary>
    ''' <param name="bEnabled">Specify whether the contol should be enabled or disabled</param>
    ''' <remarks></remarks>
    Delegate Sub EndTaskEnableHandler(ByVal bEnabled As Boolean)
    ''' <summary>
    ''' Target of setProgressEnabledCallback, so it runs on the UI thread when called through
    ''' Invoke.
    ''' </summary>
    Private Sub OnSetProgressEnabled(ByVal bEnabled As Boolean)
        cmdEndTask.Enabled = bEnabled
    End Sub
    'End of code to enable or disable the progress control
    ''' <summary>
    ''' Close the form after the collection has been completed
    ''' </summary>
    ''' <remarks></remarks>
    Delegate Sub ShutdownHandler()
    ''' <summary>
    ''' Stops the elapsed-time stopwatch and then ends the whole application, not just this form.
    ''' </summary>
    Private Sub OnCloseForm()

        _stopwatch.Stop()
        Application.Exit()
    End Sub
    'End of code to close the form after the collection has been completed

    'Start of code to set up the collection task.
    ''' <summary>
    ''' Runs the collection task
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnBeginCollect() As Boolean
        ' Returns True only when every step succeeded. Any exception is logged and gives False,
        ' and Collect then skips the report.
        Dim returnedValue As Boolean = False
        Try
            ' Refresh forces an immediate repaint so the reset values appear before the longer
            ' setup work below.
            Me.Refresh()

            Me.Text = TaskStarter.TaskName + " - GenC2 Task Status"

            lblStartTime.Text = TaskStarter.StartTime.ToLongDateString & " " & TaskStarter.StartTime.ToLongTimeString
            lblStartTime.Refresh()
            OverallProgress.Value = 0
            lblActionName.Text = "Preparing to collect..."
            lblActionName.Refresh()
            ' Creates the history folder if it is missing, because the runner's activity
            ' persistence and the settings copy in Collect both write under it.
            If Not Directory.Exists(TaskStarter.TaskHistoryPath) Then
                Directory.CreateDirectory(TaskStarter.TaskHistoryPath)
            End If
            m_taskRunner.CreateTaskActivityPersistance(TaskStarter.TaskHistoryPath)
            ' The end-task button is enabled only after setup succeeds.
            cmdEndTask.Enabled = True
            returnedValue = True
        Catch ex As Exception
            returnedValue = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Security Reports", "OnBeginCollect", ex.Message)
        End Try
        Return returnedValue
    End Function

    'End of code to set up collection task.

    'Start of code to close the form after collection.
    ''' <summary>
    ''' Capture the events fired when cancel button is clicked and close form
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdEndTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEndTask.Click

        ' Only closes the form; the button itself does not signal the runner.
        Me.Close()

    End Sub
    'End of code to close the form.
    ''' <summary>
    ''' Controls what happens when the expander is clicked.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btExpander_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btExpander.Click
        ' Toggles between the collapsed height of 177 and the expanded height of 232 at a fixed
        ' width of 560, and updates the button caption and the expanded flag to match.
        Try
            If expanded Then
                btExpander.Text = "Show &details"
                Me.Size = New System.Drawing.Size(560, 177)
                expanded = False
            Else
                btExpander.Text = "Hide &details"
                Me.Size = New System.Drawing.Size(560, 232)
                expanded = True
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "btExpander_Click", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the elapsed time as days.hours:minutes:seconds and estimates the remaining time from
    ''' the progress-bar position, then returns the estimate text.
    ''' </summary>
    Private Function TimeElapsed(ByVal timeReport As TimeSpan) As String
        Dim sResult As String = String.Empty
        Try

            Dim sFormatTime As String = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", timeReport.Days, timeReport.Hours, timeReport.Minutes, timeReport.Seconds)

            TimeLabel.Text = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", timeReport.Days, timeReport.Hours, timeReport.Minutes, timeReport.Seconds)
            ' Remaining time assumes a constant rate: elapsed seconds per progress unit times the
            ' units left. For example, 120 s at value 25 of 100 gives 120/25*75 = 360 s.
            Dim sec As Integer = (timeReport.TotalSeconds / OverallProgress.Value) * (OverallProgress.Maximum - OverallProgress.Value)
            Dim timeSpan As TimeSpan = TimeSpan.FromSeconds(sec)

            ' Used as the result only when the estimate has no whole hours, minutes or seconds.
            ' The format shows hours, minutes, seconds and milliseconds.
            Dim ibTime As String = String.Format("{0:D2}:{1:D2}:{2:D2}:{3:D2}", timeSpan.Hours, timeSpan.Minutes, timeSpan.Seconds, timeSpan.Milliseconds)
            sResult = ibTime
            ' When hours are present, only hours are reported. With 360 s the hours are 0, minutes
            ' are 6 and seconds are 0, so the result is "About 6 minutes ".
            If timeSpan.Hours > 0 Then
                sResult = String.Format("About {0}", CalculateHours(timeSpan.Hours))
            ElseIf timeSpan.Minutes > 0 And timeSpan.Seconds > 0 Then
                sResult = String.Format("About {0} and {1}", CalculateMinutes(timeSpan.Minutes), CalculateSeconds(timeSpan.Seconds))
            ElseIf timeSpan.Minutes > 0 Then
                sResult = String.Format("About {0} ", CalculateMinutes(timeSpan.Minutes))
            ElseIf timeSpan.Seconds > 0 Then
                sResult = String.Format("About {0} ", CalculateSeconds(timeSpan.Seconds))
            End If

            estimatedTime.Text = sResult.ToString()

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Security Reports", "TimeElapsed", ex.Message)
        End Try
        Return sResult
    End Function
    ''' <summary>
    ''' Returns "N seconds" for any positive value, including 1, and an empty string for zero or
    ''' negative values.
    ''' </summary>
    Private Function CalculateSeconds(ByVal value As Integer) As String
        Dim str As String = String.Empty
        Try
            If value > 0 Then
                str = String.Format("{0} seconds", value)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateSeconds", ex.Message)
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Uses the singular "hour" only for exactly 1, the plural for larger values, and returns an
    ''' empty string for zero or negative values.
    ''' </summary>
    Private Function CalculateHours(ByVal value As Integer) As String
        Dim str As String = String.Empty
        Try
            If value > 0 Then
                If value <= 1 Then
                    str = String.Format("{0} hour", value)
                Else
                    str = String.Format("{0} hours", value)
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateHours", ex.Message)
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Same rule as CalculateHours: "1 minute", "N minutes" above one, and empty for values below
    ''' one.
    ''' </summary>
    Private Function CalculateMinutes(ByVal value As Integer) As String
        Dim str As String = String.Empty
        Try
            If value > 0 Then
                If value <= 1 Then
                    str = String.Format("{0} minute", value)
                Else
                    str = String.Format("{0} minutes", value)
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "CalculateMinutes", ex.Message)
        End Try
        Return str
    End Function

    ''' <summary>
    ''' Bound to the timer's Tick through Handles but does nothing, so the timer has no visible
    ''' effect.
    ''' </summary>
    Private Sub elapsedTimer_ElapsedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ElapsedTimer.Tick
    End Sub
    ''' <summary>
    ''' Collect ad details by creating a search object in Directory service
    ''' </summary>
    ''' <param name="_taskSettings"></param>
    ''' <remarks>contains the detailed control settings saved in target root.xml</remarks>
    Private Sub GetDeletedDisabledUserDetailsFromAD(ByVal _taskSettings As TaskSettings)
        ' Stays empty unless a directory settings entry matches the task's source agent, and
        ' GetAdDetails then skips the directory query.
        Dim directoryServerName As String = ""
        Dim directoryServerUserName As String = ""
        Dim directoryServerPassword As String = ""
        Dim filterToApply As String = ""

        Dim domainName As String = ""

        Try
            ' Loads the saved directory settings and takes the first entry whose agent name
            ' matches the task's source agent. The password comes from the stored credential for
            ' that entry's user name.
            _directorySetting = DirectorySettings.CreateInstance(False)
            If _directorySetting IsNot Nothing Then
                For Each dirSetting As DirectorySettings.DirectorySettingsClass In _directorySetting.ADSettingsInfoList
                    If dirSetting.AgentName = _taskSettings.SourceAgent.AgentName Then
                        directoryServerName = dirSetting.directoryServer
                        directoryServerUserName = dirSetting.userName
                        Dim cr As System.Net.NetworkCredential = ProfileManagerBase.GetNetworkCredential(directoryServerUserName)
                        directoryServerPassword = cr.Password
                        Exit For
                    End If
                Next
            End If

            ' Chooses the search filter by task name. Any other task name leaves the filter empty.
            If TaskStarter.TaskName = "Disabled Users in AD" Then
                filterToApply = "(&(objectCategory=person)(objectClass=user)(userAccountControl:1.2.840.113556.1.4.803:=2))"
            ElseIf TaskStarter.TaskName = "Deleted Users in AD" Then
                filterToApply = "(&(objectClass=user)(!objectClass=computer)(!objectClass=contact)(!objectClass=group))"
            End If

            ' domainName is passed by reference and filled in by the search, but the value is not
            ' used after this call.
            GetAdDetails(_taskSettings, filterToApply, directoryServerName, directoryServerUserName, directoryServerPassword, domainName)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "GetDeletedDisabledUserDetailsFromAD()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Queries the directory only when a server name was found. Any exception from the query is
    ''' discarded here.
    ''' </summary>
    Public Sub GetAdDetails(ByVal _taskSettings As TaskSettings, ByVal filterToApply As String, ByVal directoryServerName As String, ByVal directoryServerUserName As String, ByVal directoryServerPassword As String, ByRef domainName As String)
        Try
            If directoryServerName <> "" Then
                ' Passes empty strings for the site user name and the SID, and leaves every
                ' optional output at its default.
                GetADUserPropertiesforAllUsers(_taskSettings, directoryServerName, directoryServerUserName, directoryServerPassword, "", filterToApply, domainName, "")
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Get Ad User properties for all users
    ''' </summary>
    ''' <param name="GCName">contains the name of directory settings</param>
    ''' <param name="userName">contains the directory user name</param>
    ''' <param name="password">contains the Directory user password</param>
    ''' <param name="sidValue">contains the value of SID</param>
    ''' <param name="_taskSettings">contains the details of the control</param>
    ''' <param name="filterToApply">contains the filter to apply while searching in directory</param>
    ''' <param name="domainName">Initially empty</param>
    ''' <param name="department">Initially empty</param>
    ''' <param name="office">Initially empty</param>
    ''' <param name="firstName">Initially empty</param>
    ''' <param name="lastName">Initially empty</param>
    ''' <param name="accountType">Initially empty</param>
    ''' <param name="isSAMAccountRequired">Need to display SAMAccountName or not</param>
    ''' <param name="isTraversal">Set to false</param>
    ''' <remarks></remarks>
    Public Sub GetADUserPropertiesforAllUsers(ByVal _taskSettings As TaskSettings, ByVal GCName As String, ByVal userName As String, ByVal password As String, ByVal spuserName As String,
        ByVal filterToApply As String, ByRef domainName As String, ByVal sidValue As String, Optional ByVal isTraversal As Boolean = False, Optional ByRef department As String = "", Optional ByRef office As String = "",
        Optional ByRef firstName As String = "", Optional ByRef lastName As String = "", Optional ByVal isSAMAccountRequired As Boolean = False, Optional ByRef accountType As String = "")
        Dim entry As DirectoryEntry = Nothing
        Dim searche As DirectorySearcher = Nothing
        Dim sBody As String = String.Empty
        Dim propertiesToLoad As [String]() = Nothing
        Dim domainNameText As String = ""
        Dim strDomain As String() = Nothing
        Dim Ad_DataTable As New DataTable

        ' The adapter and its table decide which report table receives rows. Only the two
        ' directory-user task names select a table.
        Dim adAdapter = New SqlDataAdapter
        Dim connectionString As New DBConnectionString()
        Dim dbConnection As String = connectionString.GetConnectionString()

        Ad_DataTable = New DataTable
        If TaskStarter.TaskName = "Deleted Users in AD" Then
            adAdapter = New SqlDataAdapter("Select * from ReportDeletedUsersInAD", dbConnection)
        Else
            If TaskStarter.TaskName = "Disabled Users in AD" Then
                adAdapter = New SqlDataAdapter("Select * from ReportDisabledUsersInAD", dbConnection)
            End If
        End If

        ' The command builder creates the INSERT from the SELECT, so Update can save added rows.
        ' Fill loads the table's columns and its existing rows.
        Dim cmdbuilder = New SqlCommandBuilder(adAdapter)
        adAdapter.InsertCommand = cmdbuilder.GetInsertCommand()
        adAdapter.Fill(Ad_DataTable)

        ' Loads five attributes per result: name, samAccountName, title, mail and IsDeleted.
        propertiesToLoad = New String(4) {"name", "samAccountName", "title", "mail", "IsDeleted"}
        sBody = "GC://" + GCName
        If GCName <> "" Then
            sBody += "/"
        End If
        sBody += "RootDSE"

        Try
            If userName <> "" Then
                ' Explicit credentials are used with secure binding when a user name is given.
                ' Otherwise the entry binds with the process identity.
                entry = New DirectoryEntry(sBody, userName, password, AuthenticationTypes.Secure)
            Else
                entry = New DirectoryEntry(sBody)
            End If

            Try
                domainNameText = entry.Properties("DefaultNamingContext").Value.ToString()
                sBody = "LDAP://" + GCName
                If domainNameText <> "" Then
                    If GCName <> "" Then
                        sBody += "/"
                    End If
                    sBody += domainNameText
                End If
                entry = Nothing

                Try
                    If userName <> "" Then
                        entry = New DirectoryEntry(sBody, userName, password, AuthenticationTypes.Secure)
                    Else
                        entry = New DirectoryEntry(sBody)
                    End If
                    Try
                        ' Searches the whole subtree with Tombstone enabled, so deleted objects
                        ' can appear in the results. Results come in pages of 1000, with a 10
                        ' second server limit per page.
                        searche = New DirectorySearcher(entry, filterToApply, propertiesToLoad)
                        searche.SearchScope = SearchScope.Subtree
                        searche.Tombstone = True
                        searche.PageSize = 1000
                        searche.ServerPageTimeLimit = TimeSpan.FromSeconds(10)
                        ' The domain name is the text after the first "=" in the root entry's
                        ' name. For example, "DC=corp" gives "corp".
                        strDomain = entry.Name.Split("=")
                        domainName = strDomain(1)
                        Try
                            Dim results As SearchResultCollection = Nothing
                            Try
                                results = searche.FindAll()
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetADUserPropertiesforAllUsers()", "Error retrieving searchresultcollection", ex.Message)
                            End Try
                            ' If there are more than one results then traverse the next level
                            If results.Count >= 1 Then
                                ' Counted once so the progress text can show "n of total". The
                                ' counter also advances for results that are then skipped.
                                Dim totalItemsCount As Integer = results.Count
                                Dim countvalue As Integer = 0
                                Try
                                    If TaskStarter.TaskName = "Deleted Users in AD" Then
                                        Dim setRequestExecutor As Pelvera.SharePoint.Remoting.RequestManagement.HttpRequestManager = Nothing
                                        Dim setNetrowkCredential As System.Net.NetworkCredential = Nothing
                                        ' Connects to the report's site with the report user's
                                        ' stored credential. The site's user list supplies email
                                        ' and display name for each deleted account.
                                        setNetrowkCredential = ProfileManagerBase.GetNetworkCredential(_taskSettings.ReportInfo.reportUserName)
                                        setRequestExecutor = New Pelvera.SharePoint.Remoting.RequestManagement.HttpRequestManager(setNetrowkCredential, RequestParityProvider.GetRequestParity, _taskSettings.SourceSite.AuthenticationMode)
                                        Dim errorMessage As String = ""
                                        Dim objWeb As Pelvera.SharePoint.Remoting.SPWeb = setRequestExecutor.Connect(_taskSettings.ReportInfo.reportURL, errorMessage, Nothing)
                                        For Each result As SearchResult In results

                                            Try
                                                countvalue = countvalue + 1
                                                ' Only results that carry the IsDeleted attribute
                                                ' are written. Other results count toward progress
                                                ' but add no row.
                                                If result.Properties.Contains("IsDeleted") = True Then
                                                    Dim dr_AdValue As DataRow = Nothing
                                                    dr_AdValue = Ad_DataTable.NewRow
                                                    Dim samAccountName As String = ""
                                                    If result.Properties.Contains("samAccountName") Then
                                                        samAccountName = result.Properties("samAccountName").Item(0)
                                                    End If
                                                    ' Account names take the form
                                                    ' "domain\samAccountName", which is also the login
                                                    ' name looked up on the site.
                                                    Dim AccountName As String = domainName & "\" & samAccountName
                                                    dr_AdValue(1) = AccountName
                                                    Dim email As String = Nothing
                                                    Dim displayName As String = Nothing
                                                    Try
                                                        ' Email and display name come from the first site
                                                        ' user whose login name matches. If the lookup
                                                        ' throws, both become empty strings.
                                                        If objWeb.SiteUserGroup.Where(Function(m) m.LoginName = AccountName).Select(Function(m) m.LoginName).Count > 0 Then
                                                            Dim userRow As Pelvera.SharePoint.Remoting.Schema.SiteUserGroup.UserGroupRow = objWeb.SiteUserGroup.Where(Function(m) m.LoginName = AccountName).Select(Function(m) m).FirstOrDefault()
                                                            email = userRow.Email
                                                            displayName = userRow.Name
                                                        End If
                                                    Catch ex As Exception
                                                        email = ""
                                                        displayName = ""
                                                    End Try

                                                    If result.Properties.Contains("Name") Then
                                                        Dim Name As String = result.Properties("Name").Item(0)
                                                        ' A name containing "DEL:" is cut at its first "D"
                                                        ' and trailing spaces are trimmed, so the
                                                        ' deleted-object marker at the end is removed.
                                                        If Name.Contains("DEL:") Then
                                                            Name = Name.Split("D").GetValue(0)
                                                        End If
                                                        Name = Name.TrimEnd()
                                                        dr_AdValue(2) = Name
                                                    End If
                                                    ' Columns 1 to 4 and JobID are set by position;
                                                    ' column 0 is not set here. In this branch, column 4
                                                    ' gets the site display name.
                                                    dr_AdValue(3) = email
                                                    dr_AdValue(4) = displayName
                                                    dr_AdValue("JobID") = TaskStarter.JobIds(0)
                                                    Ad_DataTable.Rows.Add(dr_AdValue)
                                                    ' Each user is saved at once. Update sends only rows
                                                    ' in the Added state, so rows loaded by Fill are not
                                                    ' inserted again, and Clear empties the table before
                                                    ' the next user.
                                                    adAdapter.Update(Ad_DataTable)
                                                    Ad_DataTable.Rows.Clear()
                                                    lblActionName.Text = "Processing user information (" & countvalue & " of " & totalItemsCount & ") from '" & GCName & "'" & ControlChars.NewLine & "Retrieving user information for '" & samAccountName & "'"
                                                    ' Sends the same label text to the hub, with no
                                                    ' percentage, after each saved user.
                                                    m_hubproxy.Invoke("ReportProgressStatus", New ReportProgressViewModel With {.jobId = TaskStarter.JobIds(0), .progress = lblActionName.Text, .reportName = TaskStarter.OriginalTaskName, .taskType = TaskStarter.TaskType})
                                                End If
                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "GetADUserPropertiesforAllUsers()", "failed to retrieve user details from Directory", ex.Message)
                                            End Try
                                        Next
                                    End If
                                    'This code will be executed when the Disabled users in AD report is selected.
                                    If TaskStarter.TaskName = "Disabled Users in AD" Then
                                        ' Reads each account's values by binding to its directory
                                        ' entry. In this branch, column 4 gets the title, and any
                                        ' failing account is skipped silently.
                                        For Each result As SearchResult In results
                                            Try
                                                countvalue = countvalue + 1
                                                Dim searchResultEntry As DirectoryEntry = result.GetDirectoryEntry()

                                                Dim dr_AdValue As DataRow = Ad_DataTable.NewRow
                                                Dim samAccountName As String = searchResultEntry.Properties("samAccountName").Value
                                                dr_AdValue(1) = domainName & "\" & searchResultEntry.Properties("samAccountName").Value.ToString()
                                                dr_AdValue(2) = searchResultEntry.Properties("Name").Value
                                                dr_AdValue(3) = searchResultEntry.Properties("mail").Value
                                                dr_AdValue(4) = searchResultEntry.Properties("title").Value
                                                dr_AdValue("JobID") = TaskStarter.JobIds(0)
                                                Ad_DataTable.Rows.Add(dr_AdValue)
                                                adAdapter.Update(Ad_DataTable)
                                                Ad_DataTable.Rows.Clear()
                                                lblActionName.Text = "Processing user information (" & countvalue & " of " & totalItemsCount & ") from '" & GCName & "'" & ControlChars.NewLine & "Retrieving user information for '" & samAccountName & "'"
                                                m_hubproxy.Invoke("ReportProgressStatus", New ReportProgressViewModel With {.jobId = TaskStarter.JobIds(0), .progress = lblActionName.Text, .reportName = TaskStarter.OriginalTaskName, .taskType = TaskStarter.TaskType})
                                            Catch ex As Exception
                                                'Do not display the error message.
                                            End Try
                                        Next
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                            ' Disposes the search results to release the directory handles held by
                            ' the collection.
                            results.Dispose()
                            results = Nothing
                        Catch ex As Exception
                        End Try
                    Catch generatedExceptionName As Exception
                    End Try
                    searche = Nothing
                Catch generatedExceptionName As Exception
                End Try
                entry = Nothing
            Catch generatedExceptionName As Exception
            End Try
        Catch generatedExceptionName As Exception
        End Try
        entry = Nothing
    End Sub
End Class
