Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports Launcher
Imports Microsoft.SharePoint.Administration
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.Models
Imports Pelvera.SPInsight.Core.Models.DataModels

Namespace Part004

    ''' <summary>
    ''' An audit report task (T106) saved as the desktop app saves it and run as Main runs it once the
    ''' licence check has passed: its window's worker sends the report to the agent that the database
    ''' names for the site (005's BroadcastService on a loopback port, on a farm in the SharePoint
    ''' stand-in), the agent stores the report's rows and its completion ends the Jobs row. Needs a
    ''' display (xvfb-run) and the SQL Server stand-in on 127.0.0.1,14330.
    ''' </summary>
    <Collection("Part004 task starter")>
    Public Class ReportRunTests

        Private Const FarmXml As String =
            "<Farm Name='AuditFarm'><CentralAdministration Url='http://ca:2013'><Site Url='/' Title='Central Administration' Owner='CORP\admin' /></CentralAdministration>" &
            "<WebApplication Name='Portal' Url='http://portal'><Site Url='/' Title='Home' Owner='CORP\admin'><User Login='CORP\ann' Name='Ann' />" &
            "  <List Title='Docs' Template='DocumentLibrary'><File Name='plan.docx' Size='2048' /></List>" &
            "</Site></WebApplication></Farm>"

        <Fact>
        Public Sub AuditReportTaskStoresTheAgentsRowsAndCompletes()
            Dim taskName As String = "Part004 Audit " & Guid.NewGuid().ToString("N")
            ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath
            Dim configFile As String = System.IO.Path.Combine(TaskManagerBase.ConfigFolderPath, "ConfigurationSettings.xml")
            Dim savedConfig As String = If(System.IO.File.Exists(configFile), System.IO.File.ReadAllText(configFile), Nothing)
            Dim configuration As New ConfigurationSettings()
            configuration.SourceSQL.ServerName = "127.0.0.1,14330"
            configuration.SourceSQL.DatabaseName = "SPInsight004A_" & Guid.NewGuid().ToString("N").Substring(0, 8)
            configuration.SourceSQL.AuthenticationMode = "SQL Server Authentication"
            configuration.SourceSQL.Username = "sa"
            Assert.True(ProfileManagerBase.AddProfile("sa", "StandIn#1"))
            Assert.True(configuration.Save())
            Dim connectionString As String = New DBConnectionString().GetConnectionString()

            SPFarm.Local = FarmLoader.Load(XDocument.Parse(FarmXml))
            Using site As New Microsoft.SharePoint.SPSite("http://portal")
                Dim docs As Microsoft.SharePoint.SPList = site.RootWeb.Lists("Docs")
                docs.Audit.AuditFlags = Microsoft.SharePoint.SPAuditMaskType.CheckIn
                docs.RootFolder.Files("plan.docx").CheckOut()
                docs.RootFolder.Files("plan.docx").CheckIn("reviewed")
            End Using
            Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
            listener.Stop()
            Dim host As New System.ServiceModel.ServiceHost(GetType(Global.BririVan.BroadcastService), New Uri(String.Format("net.tcp://127.0.0.1:{0}/BroadcastService/", port)))
            ' Opened on a thread of its own: Mono's host leaves a transaction scope open on the thread that opens it
            Dim opener As New Thread(Sub() host.Open())
            opener.Start()
            opener.Join()
            Try
                ' The agent as provisioning stores it: the site's farm and the agent's address
                Using context As New SharePointContext(connectionString)
                    Dim site As New ProvisionSiteCollection With {.Url = "http://portal", .UniqueId = Guid.NewGuid()}
                    Dim application As New ProvisionWebApplication With {.Title = "Portal", .UniqueId = Guid.NewGuid(), .ProvisionSiteCollections = New List(Of ProvisionSiteCollection) From {site}}
                    Dim agent As New ProvisionAgent With {.AgentId = "", .ServerName = "127.0.0.1", .Port = port.ToString(), .FarmType = "SharePoint"}
                    context.ProvisionFarms.Add(New ProvisionFarm With {.Name = "AuditFarm", .UniqueId = Guid.NewGuid(), .ProvisionAgents = New List(Of ProvisionAgent) From {agent}, .ProvisionWebApplications = New List(Of ProvisionWebApplication) From {application}})
                    context.SaveChanges()
                End Using

                ' The report as the desktop app's report page saves it
                Dim settings As TaskSettings = TaskSettings.CreateInstance("", "T106")
                settings.TaskName = taskName
                settings.SourceTaskName = taskName
                settings.TaskType = "T106"
                settings.SourceSite.URL = "http://portal"
                settings.SourceSite.Scope = 2
                settings.ReportInfo.reportName = "Audit Checked-In Items"
                settings.ReportInfo.reportURL = "http://portal"
                settings.ReportInfo.reportScope = 2
                settings.ReportInfo.ListTemplates = "All"
                settings.ReportInfo.reportCategory = "Audit & Compliance"
                settings.ReportInfo.reportuserId = 1
                settings.ReportInfo.reportUserName = "CORP\admin"
                settings.ReportInfo.reportHasDateRange = True
                settings.ReportInfo.ReportdateRange = "Last N Days"
                settings.ReportInfo.reportDays = 7
                Assert.True(settings.Save())

                ' What Main does with "<task>" /noprompt once the licence check has passed
                TaskStarter.TaskName = taskName
                TaskStarter.PromptEnabled = False
                TaskStarter.RetrieveTaskType()
                Assert.Equal("T106", TaskStarter.TaskType)
                TaskStarter.StartTime = Now
                TaskStarter.JobIds.Clear()
                TaskStarter.TaskHistoryPath = String.Format("{0}\{1}\{2:yyyyMMdd-HHmmss}", TaskManagerBase.TaskHistoryFolderPath, taskName, TaskStarter.StartTime)
                TaskStarter.TaskRunFolder = String.Format("{0}\{1:yyyyMMdd-HHmmss}", taskName, TaskStarter.StartTime)
                System.IO.Directory.CreateDirectory(TaskStarter.TaskHistoryPath)
                TaskStarter.UpdateTaskHistory("Terminated abnormally", False)
                Dim jobId As Integer = Assert.Single(TaskStarter.JobIds)
                TaskStarter.Credentials = CredentialCache.DefaultCredentials

                ' The window Main opens for T106; its Load starts the worker once the desktop app's hub
                ' answers, which is not here, so the test starts it as Load would
                Dim job As Job = Nothing
                Using taskForm As New Pelvera.SPInsight.AuditReportsForm()
                    Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
                    GetType(Pelvera.SPInsight.PolicyReportsForm).GetMethod("TaskStart", flags).Invoke(taskForm, Nothing)
                    Dim deadline As Date = Now.AddSeconds(120)
                    Do
                        System.Windows.Forms.Application.DoEvents()
                        Thread.Sleep(200)
                        Using context As New SharePointContext(connectionString)
                            job = context.Jobs.AsNoTracking().Single(Function(j) j.uniqueId = jobId)
                        End Using
                    Loop Until job.Status = TaskStatus.Completed OrElse Now > deadline
                End Using

                Assert.Equal(TaskStatus.Completed, job.Status)
                Assert.Equal("Completed", job.JobStatus)
                Using context As New SharePointContext(connectionString)
                    Dim rows = context.ReportAuditCheckedInItems.Where(Function(r) r.jobId = jobId).ToList()
                    Assert.Equal({"http://portal/Docs/plan.docx|Document|plan.docx"}, rows.Select(Function(r) r.item_URL & "|" & r.item_Type & "|" & r.item_Name))
                End Using

            Finally
                host.Abort()
                If savedConfig Is Nothing Then System.IO.File.Delete(configFile) Else System.IO.File.WriteAllText(configFile, savedConfig)
                For Each folder As String In New String() {System.IO.Path.Combine(TaskManagerBase.TasksFolderPath, taskName), System.IO.Path.Combine(TaskManagerBase.TaskHistoryFolderPath, taskName)}
                    If System.IO.Directory.Exists(folder) Then System.IO.Directory.Delete(folder, True)
                Next
            End Try
        End Sub

    End Class

End Namespace
