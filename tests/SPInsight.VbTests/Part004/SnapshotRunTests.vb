Imports System.Net
Imports System.Reflection
Imports System.ServiceModel
Imports System.Threading
Imports Launcher
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.Communication
Imports Pelvera.SPInsight.Core.Models
Imports Pelvera.SPInsight.Core.Models.DataModels

Namespace Part004

    ''' <summary>An agent on a loopback port: keeps the request and answers "Completed" through the client's callback.</summary>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Public Class LoopbackAgent
        Implements IBroadcastService

        Public Request As String
        Public ReadOnly Answered As New ManualResetEventSlim(False)

        Public Sub ProcessMessage(ByVal data As System.IO.Stream) Implements IBroadcastService.ProcessMessage
            Request = New System.IO.StreamReader(data).ReadToEnd()
            Dim jobId As String = XElement.Parse(Request).Element("Header").Element("JobId").Value
            Dim answer As String = "<Data><Scope>Completed</Scope><JobId>" & jobId & "</JobId><ReportName>Snapshot</ReportName></Data>"
            Dim callback As IBroadcastServiceCallback = OperationContext.Current.GetCallbackChannel(Of IBroadcastServiceCallback)()
            ThreadPool.QueueUserWorkItem(Sub(state)
                                             callback.OnNotificationSend(New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(answer)))
                                             Answered.Set()
                                         End Sub)
        End Sub

        Public Function IsAgentAvailable() As Boolean Implements IBroadcastService.IsAgentAvailable
            Return True
        End Function

        Public Function GetAgentDetails() As Dictionary(Of String, String) Implements IBroadcastService.GetAgentDetails
            Return New Dictionary(Of String, String)()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' A snapshot task (T101) run by its window's worker, behind the licence check, as Main leaves it:
    ''' the request the worker writes reaches an agent over WCF and the agent's answer goes back
    ''' through the callback channel. Needs a display (xvfb-run).
    ''' </summary>
    <Collection("Part004 task starter")>
    Public Class SnapshotRunTests

        <Fact>
        Public Sub SnapshotRequestReachesTheAgentAndItsAnswerComesBack()
            Dim taskName As String = "Part004 Run " & Guid.NewGuid().ToString("N")
            ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath
            Dim configFile As String = System.IO.Path.Combine(TaskManagerBase.ConfigFolderPath, "ConfigurationSettings.xml")
            Dim createdConfig As Boolean = Not System.IO.File.Exists(configFile)
            If createdConfig Then
                ' No database here: a closed loopback port, so the saves the run attempts fail (this takes about a minute)
                Dim configuration As New ConfigurationSettings()
                configuration.SourceSQL.ServerName = "127.0.0.1,1"
                configuration.SourceSQL.DatabaseName = "SPInsight004"
                Assert.True(configuration.Save())
            End If
            Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
            listener.Stop()
            Dim agent As New LoopbackAgent()
            Dim host As New ServiceHost(agent)
            host.AddServiceEndpoint(GetType(IBroadcastService), New NetTcpBinding(), String.Format("net.tcp://127.0.0.1:{0}/BroadcastService/", port))
            host.Open()
            Try
                Dim settings As TaskSettings = TaskSettings.CreateInstance("", "T101")
                settings.TaskName = taskName
                settings.SourceTaskName = taskName
                settings.SourceSite.Scope = 2
                settings.SourceSite.URL = "http://sharepoint.local/sites/demo"
                settings.jobType = "SnapShot-Web"
                settings.SourceAgent.AgentName = "127.0.0.1"
                settings.SourceAgent.AgentPortNumber = port.ToString()
                settings.TaskType = "T101"
                settings.InventoryCustomization.Settings = "Full"
                settings.Save()

                ' What Main does once the licence check has passed
                Assert.True(TaskStarter.ParseCommandLineOptions(New String() {"DockitSPMgrJob.exe", taskName, "/noprompt"}))
                TaskStarter.StartTime = Now
                TaskStarter.JobIds.Clear()
                TaskStarter.TaskHistoryPath = String.Format("{0}\{1}\{2:yyyyMMdd-HHmmss}", TaskManagerBase.TaskHistoryFolderPath, taskName, TaskStarter.StartTime)
                TaskStarter.TaskRunFolder = String.Format("{0}\{1:yyyyMMdd-HHmmss}", taskName, TaskStarter.StartTime)
                ' The history row that UpdateTaskHistory adds once the Jobs row is saved
                Dim jobId As Integer = 7
                TaskStarter.JobIds.Add(jobId)
                System.IO.Directory.CreateDirectory(TaskStarter.TaskHistoryPath)
                Using history As New TaskHistoryBase(taskName, "T101", System.IO.Path.Combine(TaskStarter.TaskHistoryPath, "TaskHistory.xml"))
                    history.TaskHistoryTable.Rows.Add(taskName, "T101", TaskStarter.StartTime, TaskStarter.StartTime, "Terminated abnormally", "", False, True, jobId.ToString(), TaskStarter.TaskRunFolder)
                    history.SaveHistory()
                End Using
                TaskStarter.Credentials = CredentialCache.DefaultCredentials

                ' The window's TaskStart, which its Load calls once the hub is connected; the window's
                ' thread keeps pumping messages while the worker runs
                Using taskForm As System.Windows.Forms.Form = TaskStarter.CreateTaskForm("T101")
                    Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
                    taskForm.GetType().GetMethod("TaskStart", flags).Invoke(taskForm, Nothing)
                    Dim worker As Thread = CType(taskForm.GetType().GetField("m_TaskRunnerThread", flags).GetValue(taskForm), Thread)
                    Dim deadline As Date = Now.AddSeconds(120)
                    While worker.IsAlive AndAlso Now < deadline
                        System.Windows.Forms.Application.DoEvents()
                        Thread.Sleep(20)
                    End While
                End Using

                Assert.True(agent.Answered.Wait(TimeSpan.FromSeconds(10)))
                Dim job As XElement = XElement.Parse(agent.Request).Element("Body").Element("Job")
                Assert.Equal("Get-SnapshotWeb", job.Attribute("Name").Value)
                Assert.Equal("http://sharepoint.local/sites/demo", job.Attribute("SiteURL").Value)
                Assert.Equal(jobId.ToString(), XElement.Parse(agent.Request).Element("Header").Element("JobId").Value)

            Finally
                host.Abort()
                If createdConfig Then System.IO.File.Delete(configFile)
                For Each folder As String In New String() {System.IO.Path.Combine(TaskManagerBase.TasksFolderPath, taskName), System.IO.Path.Combine(TaskManagerBase.TaskHistoryFolderPath, taskName)}
                    If System.IO.Directory.Exists(folder) Then System.IO.Directory.Delete(folder, True)
                Next
            End Try
        End Sub

    End Class

End Namespace
