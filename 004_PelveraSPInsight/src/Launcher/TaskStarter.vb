Imports Pelvera.SPInsight
Imports Pelvera.Windows.Application.Logging
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.Common
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Environment
Imports System.Net
Imports System.Net.Security
Imports System.IO
Namespace Global.Launcher
''' <summary>
''' Keeps all launcher state in module-level fields that Main, the argument parser, the task-type
''' lookup and the history writers share. Main must call ParseCommandLineOptions before anything
''' reads LogWriter, TaskName or TaskType, because only parsing fills them.
''' </summary>
Module TaskStarter

    ''' <summary>
    ''' SetupLogWriter creates this writer during argument parsing, so it is Nothing before then.
    ''' Main closes it in its Finally block.
    ''' </summary>
    Private LogWriter As Pelvera.Windows.Application.Logging.IErrorLogWriter

    ' Status Lines 
    Friend TaskName As String
    ''' <summary>
    ''' RetrieveTaskType reads this from the task or live-compare settings. It is copied into the
    ''' running-task record next to TaskName.
    ''' </summary>
    Friend OriginalTaskName As String
    ''' <summary>
    ''' Holds the type code from the settings, with any leading "R" already removed by
    ''' ParseCommandLineOptions. Main compares it with codes "T101" to "T111" to choose both the
    ''' form to run and the report type to record.
    ''' </summary>
    Friend TaskType As String
    ''' <summary>
    ''' Set once at the start of Main and combined with TaskName as the history row key. It also
    ''' names the timestamped run folder, so it must not change after startup.
    ''' </summary>
    Friend StartTime As Date
    ''' <summary>
    ''' Reset to Now on every UpdateTaskHistory call, so the stored end time is the time of the
    ''' latest status write.
    ''' </summary>
    Friend EndTime As Date
    ''' <summary>
    ''' Full folder for this run: the history root, then the task name, then StartTime as
    ''' yyyyMMdd-HHmmss. A start at 14:07:09 gives a folder name ending in "-140709".
    ''' </summary>
    Friend TaskHistoryPath As String
    ''' <summary>
    ''' Uses the same timestamp as TaskHistoryPath but leaves out the history root. It is stored as
    ''' the last column of the history row.
    ''' </summary>
    Friend TaskRunFolder As String
    Friend ReservedText As String
    ''' <summary>
    ''' Holds the remarks from the latest UpdateTaskHistory call. When SetTaskHistoryLogPath fails
    ''' it holds that exception message instead, which Main appends to the failure status.
    ''' </summary>
    Friend StatusRemarks As String

    ' Profile parameter
    Friend SecondaryProfileName As String
    ''' <summary>
    ''' Checked for credentials in non-interactive mode when no /u: argument was given.
    ''' GetUserAndDomainName splits it into domain and user parts.
    ''' </summary>
    Friend UserAccountSpec As String
    Friend ReservedSetting As String
    ''' <summary>
    ''' Set from the /profile: argument. Its stored credentials are used only when no /u: was given
    ''' and UserAccountSpec is empty.
    ''' </summary>
    Friend ProfileName As String

    Friend UserAccount As String
    ''' <summary>
    ''' Cleared at parse time and set only by /p:, so without that switch any account credentials
    ''' get an empty password.
    ''' </summary>
    Friend Password As String

    ''' <summary>
    ''' Stays alive while the task form runs. It is closed and disposed only after Application.Run
    ''' returns.
    ''' </summary>
    Friend LoginDialog As Pelvera.SharePoint.Remoting.UI.Utilities.WebSsoLoginDialog

    ' Credentials of process user  
    Friend Credentials As Net.ICredentials

    ''' <summary>
    ''' RetrieveTaskType sets this only for report task settings, not for live-compare tasks. In
    ''' interactive mode Main shows the web SSO dialog when it equals WebSSO.
    ''' </summary>
    Friend SPAuthentication As Pelvera.SharePoint.Remoting.RequestManagement.StsProvider

    ''' <summary>
    ''' Passed to the web SSO dialog. It stays empty for live-compare tasks because RetrieveTaskType
    ''' sets it only from report settings.
    ''' </summary>
    Friend SiteUrl As String = String.Empty

    Friend AuthenticationMode As Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode

    ''' <summary>
    ''' Set to True when /u: appears. The non-interactive branch then uses UserAccount and Password
    ''' and skips the account spec and profiles.
    ''' </summary>
    Friend UserArgumentGiven As Boolean = False
    ''' <summary>
    ''' Cleared by /noprompt. Main also ANDs it with Environment.UserInteractive, so a session with
    ''' no desktop never takes the prompting branch.
    ''' </summary>
    Friend PromptEnabled As Boolean = True
    ''' <summary>
    ''' Set when the scheduler reports that this task is already running. Main then runs it with the
    ''' current user's default credentials.
    ''' </summary>
    Friend TaskAlreadyRunning As Boolean = False
    ''' <summary>
    ''' The history row keyed by TaskName and StartTime. The first UpdateTaskHistory call adds it,
    ''' and later calls rewrite it in place.
    ''' </summary>
    Friend CurrentHistoryRow As DataRow = Nothing

    ''' <summary>
    ''' Unique ids of the job rows created for this run, filled by the first UpdateTaskHistory call.
    ''' Main reads only element 0 when it records the running task and marks the job started.
    ''' </summary>
    Friend JobIds As New List(Of Integer)

    ''' <summary>
    ''' Set when the stored task type starts with "R". The prefix is removed from TaskType before
    ''' any comparison uses it.
    ''' </summary>
    Friend ReportPrefixed As Boolean = False
    Friend ReimportTaskSettingsPath As String = ""

#Region " Main "
    ''' <summary>
    ''' Windows Forms dialogs and forms shown later need a single-threaded apartment on the main
    ''' thread.
    ''' </summary>
    <STAThread()>
    Public Sub Main()
        'Startup time
        StartTime = Now

        ' Grant folder access when called with the data folder path
        If ApplyArguments(Environment.GetCommandLineArgs()) Then
            ' A call that passes only the data folder path changes that folder's access rules and
            ' exits without starting any task.
            Return
        End If

        ' Makes relative paths resolve against the executable's folder even when the scheduler
        ' starts the process from another directory.
        Environment.CurrentDirectory = Application.StartupPath

        ' Both handlers only log through the active error log writer and swallow their own
        ' failures, so a handler never throws.
        AddHandler Application.ThreadException, AddressOf OnThreadException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException

        ' Terminating jobs do not process calls from non ui threads
        ' one of such call is CrashReportOptions form possible call in login part, when site is not responding
        ' causes unhandled exception and no log trace is promoted to report
        Control.CheckForIllegalCrossThreadCalls = False

        ' Enable visual style for the app
        Application.EnableVisualStyles()

        ' Points the evaluation restrictor at its settings file in the common application data
        ' folder before the evaluation check runs.
        Pelvera.Windows.Application.Usage.EvalRestrictor.EvalRestrictFile = Pelvera.SPInsight.Core.TaskManagerBase.CommonAppDataPath + "\" + "GenC2Settings.dat"

        Dim AppPath As String = Pelvera.SPInsight.Core.TaskManagerBase.CommonUserDataPath

        'Initialize product version info
        InitializeProductInfo()

        ' Ensure all paths are initialized
        If Not String.IsNullOrEmpty(Pelvera.SPInsight.Core.TaskManagerBase.DataRetrieveError) Then Return

        ' Parsing creates the log writer, reads TaskName and resolves TaskType. On False no
        ' history or job row exists yet, so only a startup line is logged.
        If Not ParseCommandLineOptions() Then

            ' Writes "<null>" in place of a missing task name or account, so the log line keeps
            ' all its fields.
            LogWriter.WriteToLog("Startup", "Main", IIf(Not TaskName Is Nothing, TaskName, "<null>"), IIf(Not UserAccount Is Nothing, UserAccount, "<null>"), "Prompt:" & CStr(PromptEnabled), "end")
            Return
        End If

        ' Evalcheck is moved here so we have product initialized
        If Not Pelvera.SPInsight.Common.EvalChecker.CheckEval(False, False, Nothing, False) Then
            ' Stops before any history folder, job row or credential work when the evaluation
            ' check fails.
            LogWriter.WriteToLog("Startup", "Main", "Evaluation has expired.")
            Return
        End If


        ' Work out paths 
        TaskHistoryPath = String.Format("{0}\{1}\{2:yyyyMMdd-HHmmss}", Pelvera.SPInsight.Core.TaskManagerBase.TaskHistoryFolderPath, TaskName, StartTime)
        ' Same timestamp as TaskHistoryPath but relative, for example "TaskName\yyyyMMdd-HHmmss".
        ' It goes into the history row so the run folder can be found from the row.
        TaskRunFolder = String.Format("{0}\{1:yyyyMMdd-HHmmss}", TaskName, StartTime)

        ' Log headers
        Dim logHeaders As New ArrayList
        ' These headers head the per-run log. Finally clears them before it moves the writer back
        ' to the general log folder.
        logHeaders.Add(New LogHeader("Task Name", TaskName))
        logHeaders.Add(New LogHeader("Task Type", TaskType.ToString))

        LogWriter.LogHeaders = logHeaders

        Try
            ' Becomes True only on a credential path that succeeded. Failed account parsing or a
            ' cancelled SSO dialog leaves it False, and then no task form starts.
            Dim canRunTask As Boolean = False

            ' Setup the log file as per the session ID 
            If SetTaskHistoryLogPath(TaskHistoryPath & "\logs") Then
                ' Logging appears to have worked thus update task history with default return 
                logHeaders = Nothing

                ' Signaling stays off while the per-run log is written. Finally turns it back on
                ' after switching to the general log folder.
                LogWriter.EnableSignaling = False
                ' Writes a pessimistic status before any work starts. This first call creates the
                ' history row and job rows and fills JobIds, so a crash later leaves "Terminated
                ' abnormally" recorded.
                UpdateTaskHistory("Terminated abnormally", False)

                ' Every HTTPS request in the process now passes through the shared certificate
                ' validation callback.
                ServicePointManager.ServerCertificateValidationCallback = AddressOf TaskManagerBase.SSLValidationResultCallback

                ' Look up the profile for proxy info
                Try
                    ' Check if a settings file exists
                    If Directory.Exists(TaskManagerBase.ConfigFolderPath) AndAlso File.Exists(TaskManagerBase.ConfigFolderPath & "\ProxySettings.XML") Then
                        ' A proxy settings file in the config folder takes precedence, and the
                        ' proxy it builds replaces the default proxy for every WebRequest.
                        Dim settings = XmlSerializationManager(Of Pelvera.SPInsight.Common.HttpProxySettings).Deserialize(TaskManagerBase.ConfigFolderPath & "\ProxySettings.XML")
                        Net.WebRequest.DefaultWebProxy = settings.GetWebProxy()
                    Else
                        ' With no settings file, the system proxy stays in place but now
                        ' authenticates as the process user.
                        Net.WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultNetworkCredentials
                    End If
                Catch exGetWebProxy As Exception
                    ' A proxy settings file that cannot be read is only logged. The fallback is
                    ' the same as having no file.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("GetWebProxy", "ApplicationEvents", exGetWebProxy.Message)
                    Net.WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultNetworkCredentials
                End Try

                ' Associate product name with the task scheduler product id
                Pelvera.Windows.Application.Schedule.ScheduleTaskSettings.AssociateProductScheduleHandle(Pelvera.SPInsight.Core.TaskManagerBase.JobSchedulerProgID, Pelvera.SPInsight.Core.TaskManagerBase.JobSchedulerHandle)

                ' Associate Schedule Task Runner application with DockIt installer
                Pelvera.Windows.Application.Schedule.ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = Application.StartupPath & "\DockitSPMgrJob.exe"

                ' If same task is already running then, set the Task Runner process credentials to the current user
                If Pelvera.Windows.Application.Schedule.ScheduleTaskSettings.IsTaskExists(TaskName, True) AndAlso Pelvera.Windows.Application.Schedule.ScheduleTaskSettings.IsTaskRunning(TaskName) Then
                    ' The scheduler reports this task as existing and running, so this run goes
                    ' ahead with no prompt and no argument-based login.
                    canRunTask = True
                    TaskAlreadyRunning = True

                    ' Replaces any /u: value with the process identity so the history row matches
                    ' the credentials actually used.
                    UserAccount = System.Environment.UserDomainName.ToString() & "\" & System.Environment.UserName.ToString()
                    Credentials = CredentialCache.DefaultCredentials
                    ' Rewrites the history row and job statuses with the updated UserAccount.
                    UpdateTaskHistory("Terminated abnormally", False)
                Else

                    ' Handle UI mode and Non-Interactive mode 
                    PromptEnabled = PromptEnabled And Environment.UserInteractive

                    ' Non-interactive credential precedence: the /u: account, then
                    ' UserAccountSpec, then ProfileName, then SecondaryProfileName, then the
                    ' process's default credentials.
                    If Not PromptEnabled Then

                        ' No prompt: credentials come from the arguments or the profile
                        canRunTask = True

                        Dim domainName As String
                        Dim username As String
                        If UserArgumentGiven Then

                            ' GetUserAndDomainName splits the account into domain and user parts.
                            ' False means it could not be split, and the run is abandoned.
                            If Pelvera.SPInsight.Core.TaskManagerBase.GetUserAndDomainName(UserAccount, domainName, username) Then

                                Credentials = New NetworkCredential(domainName, Password, username)
                            Else

                                ' Failure to log in 
                                ' Log it and exit. 
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("StartUp", "Main", "Unable to proceed")
                                ' With canRunTask False the task form never starts. The history
                                ' row keeps the "Terminated abnormally" status written earlier.
                                canRunTask = False
                            End If

                        Else

                            ' Visual Basic string comparison treats Nothing as equal to an empty
                            ' string, so unset spec and profile fields fall through to the next
                            ' ElseIf.
                            If UserAccountSpec <> String.Empty Then

                                If Pelvera.SPInsight.Core.TaskManagerBase.GetUserAndDomainName(UserAccountSpec, domainName, username) Then

                                    Credentials = New NetworkCredential(domainName, Password, username)
                                Else

                                    ' Failure to log in 
                                    ' Log it and exit. 
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("StartUp", "Main", "Unable to proceed")
                                    ' Same outcome as a bad /u: account: the failure is logged, no
                                    ' form starts, and the earlier status stays.
                                    canRunTask = False
                                End If
                            ElseIf ProfileName <> String.Empty Then
                                ' Get the collection profile from the profile manager
                                Credentials = Pelvera.SPInsight.Core.ProfileManagerBase.GetNetworkCredential(ProfileName)
                            ElseIf SecondaryProfileName <> String.Empty Then
                                ' Reached only when ProfileName is empty or unset.
                                Credentials = Pelvera.SPInsight.Core.ProfileManagerBase.GetNetworkCredential(SecondaryProfileName)
                            Else
                                ' With no account or profile supplied, the task runs as the
                                ' process user.
                                Credentials = CredentialCache.DefaultCredentials
                            End If

                        End If
                    Else

                        ' In interactive mode only a web SSO source site needs a browser login.
                        ' Every other provider uses the process identity without a dialog.
                        If SPAuthentication = Pelvera.SharePoint.Remoting.RequestManagement.StsProvider.WebSSO Then

                            ' The launcher has no account name for a federated login, so the
                            ' history records this fixed label instead.
                            UserAccount = "Federated Identity"
                            LoginDialog = New Pelvera.SharePoint.Remoting.UI.Utilities.WebSsoLoginDialog(SiteUrl)
                            LoginDialog.RunOperationName = "&Export"
                            ' OK means the login finished. The history is rewritten so it shows
                            ' the federated label. Any other result deletes this run's history
                            ' through RollbackTaskHistory.
                            If LoginDialog.ShowDialog() = DialogResult.OK Then
                                canRunTask = True
                                UpdateTaskHistory("Terminated abnormally", False)
                            Else
                                'rollback
                                RollbackTaskHistory()
                            End If

                        Else
                            ' A non-SSO site in interactive mode needs no prompt here, so the task
                            ' always runs as the current user.
                            canRunTask = True
                            Credentials = CredentialCache.DefaultCredentials
                        End If
                    End If

                    ' Do the task 
                    If canRunTask Then

                        ' To insert one record per site
                        Try
                            ' Report task settings are tried first. Nothing means the task is a
                            ' live-compare task, which the Else branch handles.
                            Dim taskSettings = Pelvera.SPInsight.Core.Models.TaskSettings.CreateInstance(TaskName, TaskType)

                            If Not taskSettings Is Nothing Then

                                Dim runningTasksDetailsObj As Pelvera.SPInsight.Core.Models.RunningTasksDetails = Nothing
                                ' When this call returns Nothing, a second call with True is made,
                                ' so a list object exists before the new record is added.
                                runningTasksDetailsObj = Pelvera.SPInsight.Core.Models.RunningTasksDetails.CreateInstance(False)

                                If runningTasksDetailsObj Is Nothing Then
                                    runningTasksDetailsObj = Pelvera.SPInsight.Core.Models.RunningTasksDetails.CreateInstance(True)
                                End If

                                Dim runningTasksDetailsClass As New Pelvera.SPInsight.Core.Models.RunningTasksDetails.RunningTasksDetailsClass()

                                ' JobIds(0) throws when UpdateTaskHistory created no job row. The
                                ' Catch below logs it and the run continues without a running-task
                                ' record.
                                runningTasksDetailsClass.jobId = JobIds(0)
                                runningTasksDetailsClass.originalTaskName = OriginalTaskName
                                runningTasksDetailsClass.taskName = TaskName
                                runningTasksDetailsClass.taskType = TaskType
                                runningTasksDetailsClass.url = taskSettings.ReportInfo.reportURL
                                runningTasksDetailsClass.agentName = taskSettings.SourceAgent.AgentName
                                runningTasksDetailsClass.userName = taskSettings.SourceSite.DomainUserName

                                ' Maps the type code to a report type, for example "T108" to
                                ' UsageReport. Any other code, including "T101", is recorded as
                                ' Inventory.
                                If TaskType = "T111" Then
                                    runningTasksDetailsClass.reportType = Pelvera.SPInsight.Core.Models.ReportType.MigrationPlanningReport
                                ElseIf TaskType = "T110" Then
                                    runningTasksDetailsClass.reportType = Pelvera.SPInsight.Core.Models.ReportType.ConfigurationReport
                                ElseIf TaskType = "T109" Then
                                    runningTasksDetailsClass.reportType = Pelvera.SPInsight.Core.Models.ReportType.PolicyReport
                                ElseIf TaskType = "T108" Then
                                    runningTasksDetailsClass.reportType = Pelvera.SPInsight.Core.Models.ReportType.UsageReport
                                ElseIf TaskType = "T107" Then
                                    runningTasksDetailsClass.reportType = Pelvera.SPInsight.Core.Models.ReportType.SecurityReport
                                ElseIf TaskType = "T106" Then
                                    runningTasksDetailsClass.reportType = Pelvera.SPInsight.Core.Models.ReportType.AuditReport
                                Else
                                    runningTasksDetailsClass.reportType = Pelvera.SPInsight.Core.Models.ReportType.Inventory
                                End If

                                ' Appends this run to the running-tasks list and saves it, so
                                ' other code reading the list can see the active report.
                                runningTasksDetailsObj.TasksDetailsList.Add(runningTasksDetailsClass)
                                runningTasksDetailsObj.Save()
                            Else
                                ' Reached only when no report task settings exist under this name.
                                ' The live-compare settings are tried instead, and if those are
                                ' missing too nothing is recorded.
                                Dim liveCompareSettings = Pelvera.SPInsight.Core.Models.LiveCompareSettings.CreateInstance(TaskName, TaskType)

                                If Not liveCompareSettings Is Nothing Then
                                    Dim runningTasksDetailsObj As Pelvera.SPInsight.Core.Models.RunningTasksDetails = Nothing
                                    runningTasksDetailsObj = Pelvera.SPInsight.Core.Models.RunningTasksDetails.CreateInstance(False)

                                    If runningTasksDetailsObj Is Nothing Then
                                        runningTasksDetailsObj = Pelvera.SPInsight.Core.Models.RunningTasksDetails.CreateInstance(True)
                                    End If

                                    Dim runningTasksDetailsClass As New Pelvera.SPInsight.Core.Models.RunningTasksDetails.RunningTasksDetailsClass()

                                    runningTasksDetailsClass.jobId = JobIds(0)
                                    runningTasksDetailsClass.originalTaskName = OriginalTaskName
                                    runningTasksDetailsClass.taskName = TaskName
                                    runningTasksDetailsClass.taskType = TaskType
                                    ' Only the first site's URL, agent and user are recorded, even
                                    ' though UpdateTaskHistory creates one job row for each site.
                                    runningTasksDetailsClass.url = liveCompareSettings.SiteDetails(0).SourceSite.SiteCollectionUrl
                                    runningTasksDetailsClass.agentName = liveCompareSettings.SiteDetails(0).SourceAgent.AgentName
                                    runningTasksDetailsClass.userName = liveCompareSettings.SiteDetails(0).SourceSite.DomainUserName
                                    ' Live-compare runs carry report type 0 instead of a named
                                    ' report type.
                                    runningTasksDetailsClass.reportType = 0

                                    runningTasksDetailsObj.TasksDetailsList.Add(runningTasksDetailsClass)
                                    runningTasksDetailsObj.Save()
                                End If
                            End If
                        Catch ex As Exception
                            ' A failure to record the running task is only logged. The task form
                            ' below still starts.
                            LogWriter.WriteToLog("Startup", "Main", ex.Message)
                        End Try

                        'Update the job table job unique ids and its status to running
                        Try

                            ' Builds the same connection that UpdateTaskHistory uses to create the
                            ' job rows, so the job written there can be found here.
                            Dim dbContext As New Pelvera.SPInsight.Core.Models.DataModels.DBConnectionString()
                            Dim conString As String = dbContext.GetConnectionString()

                            Dim job As New Pelvera.SPInsight.Core.Models.DataModels.Job

                            Using dbContextSharePoint = New Pelvera.SPInsight.Core.Models.DataModels.SharePointContext(conString)

                                ' Loads every job into memory and picks the one whose uniqueId
                                ' matches the first recorded id. A missing job gives Nothing, the
                                ' next line throws, and the Catch logs it.
                                job = dbContextSharePoint.Jobs.ToList().Find(Function(x) x.uniqueId = JobIds(0))

                                ' Moves the job from Added, the status UpdateTaskHistory gave it,
                                ' to Started before the task UI opens.
                                job.Status = Pelvera.SPInsight.Core.TaskStatus.Started
                                dbContextSharePoint.SaveChanges()

                            End Using

                        Catch ex As Exception
                            LogWriter.WriteToLog("Startup", "Main", ex.Message)
                        End Try

                        ' Application.Run blocks until the chosen form closes, and the task itself
                        ' runs inside that form. Any code that is not one of these report codes
                        ' opens the live-compare runner form.
                        If TaskType = "T101" Then
                            System.Windows.Forms.Application.Run(New Pelvera.SPInsight.MainForm())
                        ElseIf TaskType = "T106" Then
                            System.Windows.Forms.Application.Run(New Pelvera.SPInsight.AuditReportsForm())
                        ElseIf TaskType = "T107" Then
                            System.Windows.Forms.Application.Run(New Pelvera.SPInsight.SecurityReportsForm())
                        ElseIf TaskType = "T108" Then
                            System.Windows.Forms.Application.Run(New Pelvera.SPInsight.UsageReportsForm())
                        ElseIf TaskType = "T109" Then
                            System.Windows.Forms.Application.Run(New Pelvera.SPInsight.PolicyReportsForm())
                        ElseIf TaskType = "T110" Then
                            System.Windows.Forms.Application.Run(New Pelvera.SPInsight.ConfigurationReportsForm())
                        ElseIf TaskType = "T111" Then
                            System.Windows.Forms.Application.Run(New Pelvera.SPInsight.MigrationPlanning())
                        Else
                            System.Windows.Forms.Application.Run(New Pelvera.SPInsight.LiveCompareTaskRunnerForm())
                        End If

                        ' The dialog exists only after a web SSO login. It stays open until the
                        ' task form closes and is then released.
                        If Not LoginDialog Is Nothing Then

                            LoginDialog.Close()
                            LoginDialog.Dispose()

                        End If

                    End If
                End If
            Else
                'Something is wrong
                UpdateTaskHistory("Failed: the following error occurred while creating activity log." & vbCrLf & StatusRemarks, True)
            End If
            logHeaders = Nothing
        Catch ex As Exception
            ' Any exception that escapes the run is logged to whichever log path is current at
            ' that point.
            LogWriter.WriteToLog("Startup", "Main", ex.Message)
        Finally
            ' Finally moves the writer back to the general log folder, turns signaling back on and
            ' writes an end line. Errors are ignored so that the writer is always closed
            ' afterwards.
            Try
                LogWriter.LogHeaders = Nothing
                If SetTaskHistoryLogPath(TaskManagerBase.LogFolderPath) Then
                    LogWriter.EnableSignaling = True
                    LogWriter.WriteToLog("Startup", "Main", TaskName, TaskType, "end")
                End If

            Catch ex As Exception
                ' Ignore the exception while disposing the LogWriter
            End Try

            ' Dispose the log textwriter
            ' Close the log writer

            ErrorLog.CloseErrorLogWriter(LogWriter)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on exactly one argument after the program path, and only when it equals the fixed
    ''' data folder path, ignoring case. Any other argument list returns False and normal startup
    ''' continues.
    ''' </summary>
    Private Function ApplyArguments(ByVal args As String()) As Boolean
        If args.Length = 2 Then
            Dim dataPath As String = args(1)
            If dataPath.Equals("C:\ProgramData\Pelvera\SPInsight", StringComparison.InvariantCultureIgnoreCase) Then
                Dim dataFolder As New DirectoryInfo(dataPath)
                If dataFolder.Exists Then
                    Dim accessRule As FileSystemAccessRule
                    Dim folderSecurity As DirectorySecurity = dataFolder.GetAccessControl()
                    ' Gives the world SID Modify rights, inherited by subfolders and files.
                    ' InheritOnly makes the rule apply to the folder's children but not to the
                    ' folder itself.
                    accessRule = New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), FileSystemRights.Modify, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow)
                    folderSecurity.AddAccessRule(accessRule)
                    dataFolder.SetAccessControl(folderSecurity)
                End If
                ' Returns True even when the folder does not exist, so Main still exits without
                ' running a task.
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Falls back to empty product strings when the executable's version info cannot be read, so
    ''' Product is initialized on both paths.
    ''' </summary>
    Private Sub InitializeProductInfo()
        Dim versionInfo As FileVersionInfo = Nothing
        Try
            versionInfo = FileVersionInfo.GetVersionInfo(Application.ExecutablePath)
        Catch ex As Exception
            versionInfo = Nothing
        End Try

        If Not versionInfo Is Nothing Then
            Product.InitializeProductInfo(versionInfo)
        Else
            Product.InitializeProductInfo("", "", "", "")
        End If
    End Sub

#End Region

#Region " Log Writer Methods "

    ' Set up the Log Writer
    ' Create the error log file in the task history logs directory
    Private Function SetupLogWriter() As Boolean

        ' Rebuilds the run folder from StartTime because Main computes TaskHistoryPath only after
        ' parsing. Any exception returns False, and LogWriter may then be partly configured.
        Dim Success As Boolean = False
        Dim historyFolder As String
        Try
            LogWriter = ErrorLog.CreateErrorLogWriter(LogFileType.ProductJobLog)

            LogWriter.ProductName = Product.ShortName
            LogWriter.ProductLongName = Product.FullName
            LogWriter.ProductVersion = Product.Version
            LogWriter.GatewaySignalName = "GenC2 Product Log Gateway"
            LogWriter.EnableSignaling = True
            historyFolder = String.Format("{0}\{1}\{2:yyyyMMdd-HHmmss}", Pelvera.SPInsight.Core.TaskManagerBase.TaskHistoryFolderPath, TaskName, StartTime)
            LogWriter.ErrorLogPath = String.Format("{0}\{1}", historyFolder, "logs")
            Success = True
        Catch ex As Exception
            Success = False
        End Try

        Return Success
    End Function


    ''' <summary>
    ''' Setting ErrorLogPath can throw. The message is kept in StatusRemarks so that Main can
    ''' include it in the failure status.
    ''' </summary>
    Private Function SetTaskHistoryLogPath(ByVal FullPath As String) As Boolean

        ' Makes the error log file with the full path 
        Dim Success As Boolean = False
        Try
            LogWriter.ErrorLogPath = FullPath
            Success = True
        Catch ex As Exception
            Success = False
            StatusRemarks = ex.Message
        End Try

        Return Success
    End Function

    ' Given a date, return string in standard format M/d/yyyy h:mm:ss
    Private Function GetStandardDate(ByVal dt As Date) As String

        ' The Visual Basic date parts are not zero-padded and Hour gives 0 to 23, so a time of
        ' 9:05:03 becomes "9:5:3".
        Dim s As String
        s = Month(dt) & "/" & Microsoft.VisualBasic.Day(dt) & "/" & Year(dt)
        s = s & " " & Hour(dt) & ":" & Minute(dt) & ":" & Second(dt)
        GetStandardDate = s
    End Function


#End Region

#Region "Parse command line options"


    ' Conditions: 
    ' No args need to be set 
    ' will check about parameters
    Private Function ParseCommandLineOptions() As Boolean

        ' Key values when promoting to job task
        UserAccount = System.Environment.UserDomainName.ToString() & "\" & Environment.UserName.ToString
        ' Defaults so that a run without /u: or /p: records the process user with an empty
        ' password.
        Password = String.Empty

        Dim taskNameRetrieved As Boolean = False

        ' Accepts 2 to 9 elements counting the program path, which is 1 to 8 user arguments. Any
        ' other count goes to the argument-error branch.
        If Environment.GetCommandLineArgs().Length >= 2 AndAlso Environment.GetCommandLineArgs().Length <= 9 Then

            Dim numberOfArguments As Integer = Environment.GetCommandLineArgs().Length

            ' Do not see job scheduler to have validation for user input
            ' Parameters come from the determinant XML file  which will have fixed structure
            ' therefore verification is unnecessary
            Dim cmdLineArgIsPassword As TriState = Microsoft.VisualBasic.TriState.UseDefault
            ' The first element returned by GetCommandLineArgs is the program path, so the loop
            ' skips it.
            Dim skipExeName As Boolean = True
            Dim inputVal As String
            For Each inputVal In Environment.GetCommandLineArgs()
                inputVal = inputVal.Trim()

                If skipExeName Then
                    skipExeName = False
                    'Skip the program name
                Else
                    ' Prefix checks ignore case, so "/U:" also works. A bare "/u:" yields an empty
                    ' account but still sets UserArgumentGiven.
                    If inputVal.StartsWith("/u:", True, System.Globalization.CultureInfo.InvariantCulture) Then
                        UserAccount = IIf(inputVal.Length > 3, inputVal.Trim.Substring(3), "")

                        ' Flag that a user account was given
                        UserArgumentGiven = True
                    ElseIf inputVal.StartsWith("/p:", True, System.Globalization.CultureInfo.InvariantCulture) Then

                        ' Same rule as /u:: the text after the three-character prefix, or empty
                        ' when nothing follows it.
                        Password = IIf(inputVal.Length > 3, inputVal.Trim.Substring(3), "")

                    ElseIf String.Compare(inputVal, "/noprompt", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then

                        ' Must match the whole argument. For example, "/noprompt:x" falls to the
                        ' invalid-parameter branch.
                        PromptEnabled = False

                    ElseIf inputVal.StartsWith("/profile:", True, System.Globalization.CultureInfo.InvariantCulture) Then

                        ' "/profile:" is nine characters long, so the profile name starts at index
                        ' 9.
                        Dim profileArgument As String = IIf(inputVal.Length > 9, inputVal.Trim.Substring(9), "")
                        ProfileName = profileArgument

                    ElseIf Not taskNameRetrieved AndAlso Not inputVal.StartsWith("/", True, System.Globalization.CultureInfo.InvariantCulture) Then

                        ' The first bare argument that does not start with "/" becomes the task
                        ' name. Later bare arguments fall to the Else branch and are logged as
                        ' invalid.
                        TaskName = inputVal
                        taskNameRetrieved = True

                    Else
                        ' An unknown switch is only logged, and parsing continues with the next
                        ' argument.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "ParseCommandLineOptions", "Invalid parameter value given", inputVal)
                    End If
                End If
            Next

            ' Set up logging anyways
            If Not SetupLogWriter() Then
                ' Jumps to the end label without executing any Return, so the function returns its
                ' default value, False.
                GoTo RETURN_STATEMENT
            End If

            If taskNameRetrieved AndAlso TaskName <> String.Empty Then

                TaskType = String.Empty
                ' Empty TaskType afterwards means the task was not found or its settings could not
                ' be read. Execution then falls through to the end label and returns False.
                RetrieveTaskType()
                If Not TaskType = String.Empty Then

                    'Resume Failed Tasks
                    If TaskType.StartsWith("R") Then
                        ReportPrefixed = True
                        TaskType = TaskType.Substring(1)
                    End If
                    Return True
                End If

            Else
                ' Parsing ran but found no task name, so there is nothing to run.
                Return False
            End If

        Else
            ' Parameters that are not canonical 
            SetupLogWriter()
            ' Shows the message box only when a user can see it. A scheduled run that has no
            ' desktop only logs.
            If Environment.UserInteractive Then
                MessageBox.Show("Argument Error, hence " & Product.ShortName & " cannot proceed", Product.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "ParseCommandLineOptions", "Argument Error.")
            Return False
        End If
' Reached through the GoTo, or when TaskType stays empty. The function then returns its default
' value, False.
RETURN_STATEMENT:
    End Function

#End Region

#Region "UpdateTaskHistory"

    ''' <summary>
    ''' Writes the remarks as the status to both the run's XML history and the job table. The first
    ''' call, when no row exists for TaskName and StartTime, creates the job rows, fills JobIds and
    ''' adds the row. Later calls update each job's end time and status and overwrite the row.
    ''' </summary>
    Public Sub UpdateTaskHistory(ByVal remarks As String, Optional ByVal unlock As Boolean = False)
        Dim historyTable As DataTable = Nothing
        Try

            ' Create a log 
            Dim dbContext As New Pelvera.SPInsight.Core.Models.DataModels.DBConnectionString()
            Dim conString As String = dbContext.GetConnectionString()


            Using dbContextSharePoint = New Pelvera.SPInsight.Core.Models.DataModels.SharePointContext(conString)

                Dim jobModel As New Pelvera.SPInsight.Core.Models.DataModels.Job

                Try
                    StatusRemarks = remarks
                    EndTime = Now

                    ' The history file lives inside this run's timestamped folder, so each run
                    ' keeps its own TaskHistory.xml.
                    Using taskHistory As New TaskHistoryBase(TaskName, TaskType, IO.Path.Combine(TaskHistoryPath, "TaskHistory.xml"))

                        historyTable = taskHistory.TaskHistoryTable

                        If Not historyTable Is Nothing Then
                            ' Looks the row up by the pair of values TaskName and StartTime.
                            CurrentHistoryRow = historyTable.Rows.Find(New Object() {TaskName, StartTime})

                            Try

                                If CurrentHistoryRow Is Nothing Then

                                    ' When JobIds is already filled but no row is found, nothing
                                    ' is added and only the save below runs.
                                    If JobIds.Count = 0 Then

                                        ' Live-compare settings are tried first here, which is the
                                        ' reverse of the order Main uses. Each site gets its own
                                        ' job row.
                                        Dim liveCompareSettings = Pelvera.SPInsight.Core.Models.LiveCompareSettings.CreateInstance(TaskName, TaskType)

                                        If Not liveCompareSettings Is Nothing Then

                                            For counter As Integer = 0 To liveCompareSettings.SiteDetails.Count() - 1

                                                Dim liveCompareSettingsSite As Pelvera.SPInsight.Core.Models.LiveCompareSettingsSite = liveCompareSettings.SiteDetails(counter)

                                                jobModel.JobName = TaskName
                                                jobModel.TaskName = TaskName
                                                jobModel.JobStarted = StartTime
                                                jobModel.JobStatus = StatusRemarks
                                                jobModel.JobEnded = EndTime
                                                jobModel.JobType = TaskType
                                                jobModel.URL = liveCompareSettingsSite.SourceSite.URL
                                                jobModel.SiteCollectionUrl = liveCompareSettingsSite.SourceSite.SiteCollectionUrl
                                                jobModel.UserName = liveCompareSettingsSite.SourceSite.DomainUserName
                                                jobModel.Status = Pelvera.SPInsight.Core.TaskStatus.Added

                                                dbContextSharePoint.Jobs.Add(jobModel)
                                                dbContextSharePoint.SaveChanges()

                                                ' The id is read after SaveChanges, once the
                                                ' database has assigned it. It feeds the
                                                ' comma-joined id column and Main's JobIds(0)
                                                ' lookups.
                                                JobIds.Add(jobModel.uniqueId)

                                            Next

                                            ' Row columns: name, type, start, end, status,
                                            ' account, unlock flag, True, comma-joined job ids,
                                            ' run folder. Job ids 12 and 13 are stored as "12,13".
                                            CurrentHistoryRow = historyTable.Rows.Add(jobModel.JobName, TaskType, StartTime, EndTime, StatusRemarks, UserAccount, unlock, True, String.Join(Of Integer)(",", JobIds.ToArray()), TaskRunFolder)
                                        Else

                                            ' The report-task path creates a single job row. If
                                            ' the settings are missing, the next line throws and
                                            ' the inner Catch logs it.
                                            Dim taskSettings = Pelvera.SPInsight.Core.Models.TaskSettings.CreateInstance(TaskName, TaskType)

                                            jobModel.JobName = taskSettings.SourceTaskName
                                            jobModel.TaskName = taskSettings.TaskName
                                            jobModel.JobStarted = StartTime
                                            jobModel.JobStatus = StatusRemarks
                                            jobModel.JobEnded = EndTime
                                            jobModel.JobType = TaskType
                                            jobModel.URL = taskSettings.SourceSite.URL
                                            jobModel.SiteCollectionUrl = taskSettings.SourceSite.SiteCollectionURL
                                            ' Unlike the live-compare path, the user name here
                                            ' comes from the report info rather than from the
                                            ' source site.
                                            jobModel.UserName = taskSettings.ReportInfo.reportUserName
                                            jobModel.Status = Pelvera.SPInsight.Core.TaskStatus.Added

                                            dbContextSharePoint.Jobs.Add(jobModel)
                                            dbContextSharePoint.SaveChanges()

                                            JobIds.Add(jobModel.uniqueId)

                                            CurrentHistoryRow = historyTable.Rows.Add(TaskName, TaskType, StartTime, EndTime, StatusRemarks, UserAccount, unlock, True, String.Join(Of Integer)(",", JobIds.ToArray()), TaskRunFolder)
                                        End If
                                    End If

                                Else
                                    Dim indexvar As Integer

                                    ' Each id is looked up by loading all jobs. The row is
                                    ' rewritten inside this loop, so when JobIds is empty the XML
                                    ' row keeps its old values.
                                    For indexvar = 0 To JobIds.Count - 1
                                        Dim jobId As Integer = JobIds(indexvar)
                                        jobModel = dbContextSharePoint.Jobs.ToList().Find(Function(x) x.uniqueId = jobId)
                                        jobModel.JobEnded = EndTime
                                        jobModel.JobStatus = StatusRemarks
                                        dbContextSharePoint.SaveChanges()

                                        CurrentHistoryRow.ItemArray = New Object() {TaskName, TaskType, StartTime, EndTime, StatusRemarks, UserAccount, unlock, True, String.Join(Of Integer)(",", JobIds.ToArray()), TaskRunFolder}
                                    Next
                                End If

                                ' Saves the XML only after the job rows are updated. An exception
                                ' before this point leaves the file unchanged.
                                taskHistory.SaveHistory()
                            Catch ex As Exception
                                ' The inner Catch covers row and job updates and the outer Catch
                                ' covers opening the history. The outermost Catch below uses the
                                ' active writer for connection failures.
                                LogWriter.WriteToLog("Startup", "UpdateTaskHistory", ex.Message)
                            End Try
                        End If

                        historyTable = Nothing

                    End Using

                Catch ex As Exception
                    LogWriter.WriteToLog("Startup", "UpdateTaskHistory", ex.Message)
                End Try
            End Using

        Catch ex As Exception
            ' Uses ErrorLog.ActiveErrorLogWriter rather than LogWriter for failures that happen
            ' before or while the database context opens.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "UpdateTaskHistory", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Called when the SSO login is cancelled. It deletes this run's history folder and, only if
    ''' that deletion succeeds, removes the history entry for TaskName and StartTime.
    ''' </summary>
    Public Sub RollbackTaskHistory()
        Dim taskHistory As TaskBase = Nothing
        Dim historyTable As DataTable = Nothing
        Try
            taskHistory = New TaskBase(TaskName, TaskType)
            historyTable = taskHistory.TaskHistoryTable

            If Not historyTable Is Nothing Then
                If TaskManagerBase.DeleteTaskHistoryFolder(TaskHistoryPath, True) Then
                    ' Update the history table 
                    TaskManagerBase.DeleteTaskHistory(TaskName, StartTime, historyTable)
                End If
            End If
        Catch ex As Exception
            LogWriter.WriteToLog("Startup", "RollbackTaskHistory", ex.Message)
        Finally
            ' Disposes the table and the data set it came from, even when the deletion failed.
            If Not historyTable Is Nothing Then
                historyTable.Dispose()
                historyTable = Nothing
            End If

            If Not taskHistory Is Nothing Then
                taskHistory.TaskHistorySet.Dispose()
                taskHistory = Nothing
            End If
        End Try
    End Sub

#End Region

#Region " Retrieve task type "

    ''' <summary>
    ''' Report task settings are tried first with the type "Unknown". Only that path sets the
    ''' provider, site URL and authentication mode. If neither settings object exists, the exception
    ''' is logged and TaskType stays empty.
    ''' </summary>
    Public Sub RetrieveTaskType()
        Try
            Dim taskMgr As New TaskManagerBase
            If Not TaskName Is Nothing AndAlso Not String.IsNullOrEmpty(TaskName) AndAlso TaskManagerBase.IsTaskExists(TaskName) Then
                Dim taskSettings = Pelvera.SPInsight.Core.Models.TaskSettings.CreateInstance(TaskName, "Unknown")
                If taskSettings Is Nothing Then

                    Dim liveCompareSettings = Pelvera.SPInsight.Core.Models.LiveCompareSettings.CreateInstance(TaskName, "Unknown")

                    TaskType = liveCompareSettings.TaskType
                    OriginalTaskName = liveCompareSettings.SourceTaskName
                Else
                    OriginalTaskName = taskSettings.SourceTaskName
                    TaskType = taskSettings.TaskType
                    SPAuthentication = taskSettings.SourceSite.Provider
                    SiteUrl = taskSettings.SourceSite.URL
                    AuthenticationMode = taskSettings.SourceSite.AuthenticationMode
                End If
            End If
        Catch ex As Exception
            LogWriter.WriteToLog("Startup", "RetrieveTaskType", ex.Message)
        End Try
    End Sub

#End Region

#Region "Application Events"
    ' TaskScheduler Error event 
    Private Sub OnThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        ' Catches exceptions raised on the UI thread while a task form runs and only logs them.
        ' Any failure inside the handler is swallowed.
        Try
            Dim ex As Exception = e.Exception
            If Not ErrorLog.ActiveErrorLogWriter Is Nothing Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "OnThreadException", ex)
            End If
        Catch ex As Exception
            'Ignore
        End Try
    End Sub

    ' TaskScheduler Unhandled exception event
    Private Sub OnUnhandledException(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        Try
            ' If ExceptionObject is not an Exception, CType throws and the surrounding Catch
            ' ignores it.
            Dim ex As Exception = CType(e.ExceptionObject, Exception)
            If Not ErrorLog.ActiveErrorLogWriter Is Nothing Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "OnUnhandledException", ex)
            End If
        Catch ex As Exception
            'Ignore
        End Try
    End Sub
#End Region

End Module
End Namespace
