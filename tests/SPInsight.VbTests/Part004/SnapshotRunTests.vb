Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports Launcher
Imports Microsoft.SharePoint.Administration
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.Models
Imports Pelvera.SPInsight.Core.Models.DataModels

Namespace Part004

    ''' <summary>The runner's tests share its static state and the SharePoint stand-in's farm: they run alone.</summary>
    <CollectionDefinition("Part004 task starter", DisableParallelization:=True)>
    Public Class TaskStarterCollection
    End Class

    ''' <summary>
    ''' A snapshot task (T101) run as Main runs it once the licence check has passed: the Jobs row,
    ''' the window's worker sending the request to the agent (005's BroadcastService on a loopback
    ''' port, on a farm in the SharePoint stand-in), and the agent's answers imported by the
    ''' client's callback. Needs a display (xvfb-run) and the SQL Server stand-in on 127.0.0.1,14330.
    ''' </summary>
    <Collection("Part004 task starter")>
    Public Class SnapshotRunTests

        Private Const FarmXml As String =
            "<Farm Name='RunnerFarm'><Server Name='SP01' Role='SingleServerFarm' />" &
            "<CentralAdministration Url='http://ca:2013'><Site Url='/' Title='Central Administration' Owner='CORP\admin' /></CentralAdministration>" &
            "<WebApplication Name='Portal' Url='http://portal'><ContentDatabase Name='WSS_Content' Server='SQL01' />" &
            "  <Site Url='/' Title='Home' Owner='CORP\admin'><User Login='CORP\ann' Name='Ann' />" &
            "    <List Title='Docs' Template='DocumentLibrary'><File Name='plan.docx' Size='2048' /></List>" &
            "    <Web Url='team' Title='Team'><List Title='Tasks' Template='Tasks'><Item Title='Review' /></List></Web>" &
            "  </Site>" &
            "  <Site Url='/sites/hr' Title='HR' Owner='CORP\admin'><List Title='Forms' Template='DocumentLibrary' /></Site>" &
            "</WebApplication>" &
            "<WebApplication Name='MySites' Url='http://my'><Site Url='/' Title='My' Owner='CORP\admin' /></WebApplication>" &
            "</Farm>"

        <Fact>
        Public Sub SnapshotOfTheFarmIsImportedAndTheJobCompletes()
            Dim taskName As String = "Part004 Run " & Guid.NewGuid().ToString("N")
            ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath
            Dim configFile As String = System.IO.Path.Combine(TaskManagerBase.ConfigFolderPath, "ConfigurationSettings.xml")
            Dim savedConfig As String = If(System.IO.File.Exists(configFile), System.IO.File.ReadAllText(configFile), Nothing)
            Dim configuration As New ConfigurationSettings()
            configuration.SourceSQL.ServerName = "127.0.0.1,14330"
            configuration.SourceSQL.DatabaseName = "SPInsight004_" & Guid.NewGuid().ToString("N").Substring(0, 8)
            configuration.SourceSQL.AuthenticationMode = "SQL Server Authentication"
            configuration.SourceSQL.Username = "sa"
            Assert.True(ProfileManagerBase.AddProfile("sa", "StandIn#1"))
            Assert.True(configuration.Save())
            Dim connectionString As String = New DBConnectionString().GetConnectionString()

            SPFarm.Local = FarmLoader.Load(XDocument.Parse(FarmXml))
            Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
            listener.Stop()
            ' The agent opens its endpoint as ServiceInitializer does, on a thread of its own: the
            ' service type on a base address
            Dim host As New System.ServiceModel.ServiceHost(GetType(BririVan.BroadcastService), New Uri(String.Format("net.tcp://localhost:{0}/BroadcastService/", port)))
            Dim agentStart As New Thread(Sub() host.Open())
            agentStart.Start()
            agentStart.Join()
            Try
                Dim settings As TaskSettings = TaskSettings.CreateInstance("", "T101")
                settings.TaskName = taskName
                settings.SourceTaskName = taskName
                settings.SourceSite.Scope = 0
                settings.SourceSite.URL = "http://portal"
                settings.SourceAgent.AgentName = "localhost"
                settings.SourceAgent.AgentPortNumber = port.ToString()
                settings.TaskType = "T101"
                settings.InventoryCustomization.Settings = "Full"
                settings.Save()

                ' What Main does once the licence check has passed
                TaskStarter.TaskName = taskName
                TaskStarter.PromptEnabled = False
                TaskStarter.RetrieveTaskType()
                TaskStarter.StartTime = Now
                TaskStarter.JobIds.Clear()
                TaskStarter.TaskHistoryPath = String.Format("{0}\{1}\{2:yyyyMMdd-HHmmss}", TaskManagerBase.TaskHistoryFolderPath, taskName, TaskStarter.StartTime)
                TaskStarter.TaskRunFolder = String.Format("{0}\{1:yyyyMMdd-HHmmss}", taskName, TaskStarter.StartTime)
                System.IO.Directory.CreateDirectory(TaskStarter.TaskHistoryPath)
                TaskStarter.UpdateTaskHistory("Terminated abnormally", False)
                Dim jobId As Integer = Assert.Single(TaskStarter.JobIds)
                TaskStarter.Credentials = CredentialCache.DefaultCredentials

                ' The window's TaskStart, which its Load calls once the hub is connected; the window's
                ' thread keeps pumping messages while the worker runs and the answers come in
                Dim job As Job = Nothing
                Using taskForm As System.Windows.Forms.Form = New Pelvera.SPInsight.MainForm()
                    Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
                    taskForm.GetType().GetMethod("TaskStart", flags).Invoke(taskForm, Nothing)
                    Dim worker As Thread = CType(taskForm.GetType().GetField("m_TaskRunnerThread", flags).GetValue(taskForm), Thread)
                    Dim deadline As Date = Now.AddSeconds(180)
                    Do
                        System.Windows.Forms.Application.DoEvents()
                        Thread.Sleep(200)
                        Using context As New SharePointContext(connectionString)
                            job = context.Jobs.AsNoTracking().Single(Function(j) j.uniqueId = jobId)
                        End Using
                    Loop Until (Not worker.IsAlive AndAlso job.Status = TaskStatus.Completed) OrElse Now > deadline
                End Using

                Assert.Equal("Completed", job.JobStatus)
                Assert.Equal(TaskStatus.Completed, job.Status)
                Using context As New SharePointContext(connectionString)
                    Dim applications As List(Of String) = context.WebApplications.Where(Function(w) w.JobId = jobId).Select(Function(w) w.Title).ToList()
                    Assert.Contains("Portal", applications)
                    Assert.Contains("MySites", applications)
                    Assert.Equal(3, context.SiteCollections.Where(Function(s) s.JobId = jobId AndAlso Not s.url.StartsWith("http://ca")).Count())
                    Assert.Contains("http://portal/team", context.Webs.Where(Function(w) w.JobId = jobId).Select(Function(w) w.Url).ToList())
                    Dim lists As List(Of String) = context.Lists.Where(Function(l) l.JobId = jobId).Select(Function(l) l.Title).ToList()
                    Assert.Contains("Tasks", lists)
                    Assert.Contains("Forms", lists)
                    Assert.Contains("plan.docx", context.ListItemMetaDatas.Where(Function(m) m.lists.JobId = jobId AndAlso m.lists.Title = "Docs").Select(Function(m) m.ItemName).ToList())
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
