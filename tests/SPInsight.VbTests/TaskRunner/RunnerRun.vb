Imports System.Net
Imports System.Threading
Imports Launcher
Imports Microsoft.SharePoint.Administration
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.Models
Imports Pelvera.SPInsight.Core.Models.DataModels

Namespace TaskRunner

    ''' <summary>
    ''' One run of the task runner for a test: the product's settings on the SQL Server stand-in with
    ''' a database of its own, the farm in the SharePoint stand-in and the agent's BroadcastService on a
    ''' free loopback port; Dispose stops the agent, restores the settings and drops the task's folders.
    ''' </summary>
    Public Class RunnerRun
        Implements IDisposable

        Public ReadOnly TaskName As String
        Public ReadOnly ConnectionString As String
        Public ReadOnly Port As Integer
        Public JobId As Integer
        Private ReadOnly configFile As String = System.IO.Path.Combine(TaskManagerBase.ConfigFolderPath, "ConfigurationSettings.xml")
        Private ReadOnly savedConfig As String
        Private ReadOnly host As System.ServiceModel.ServiceHost

        Public Sub New(ByVal taskPrefix As String, ByVal databasePrefix As String, ByVal farmXml As String, ByVal agentHost As String)
            TaskName = taskPrefix & Guid.NewGuid().ToString("N")
            ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath
            savedConfig = If(System.IO.File.Exists(configFile), System.IO.File.ReadAllText(configFile), Nothing)
            Dim configuration As New ConfigurationSettings()
            configuration.SourceSQL.ServerName = "127.0.0.1,14330"
            configuration.SourceSQL.DatabaseName = databasePrefix & Guid.NewGuid().ToString("N").Substring(0, 8)
            configuration.SourceSQL.AuthenticationMode = "SQL Server Authentication"
            configuration.SourceSQL.Username = "sa"
            Assert.True(ProfileManagerBase.AddProfile("sa", "StandIn#1"))
            Assert.True(configuration.Save())
            ConnectionString = New DBConnectionString().GetConnectionString()

            SPFarm.Local = FarmLoader.Load(XDocument.Parse(farmXml))
            Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Port = CType(listener.LocalEndpoint, IPEndPoint).Port
            listener.Stop()
            ' The agent opens its endpoint as ServiceInitializer does, on a thread of its own (Mono's host
            ' leaves a transaction scope open on the thread that opens it): the service type on a base address
            host = New System.ServiceModel.ServiceHost(GetType(Global.BririVan.BroadcastService), New Uri(String.Format("net.tcp://{0}:{1}/BroadcastService/", agentHost, Port)))
            Dim opener As New Thread(Sub() host.Open())
            opener.Start()
            opener.Join()
        End Sub

        ''' <summary>What Main does with "&lt;task&gt;" /noprompt once the licence check has passed.</summary>
        Public Sub StartTask()
            TaskStarter.TaskName = TaskName
            TaskStarter.PromptEnabled = False
            TaskStarter.RetrieveTaskType()
            TaskStarter.StartTime = Now
            TaskStarter.JobIds.Clear()
            TaskStarter.TaskHistoryPath = String.Format("{0}\{1}\{2:yyyyMMdd-HHmmss}", TaskManagerBase.TaskHistoryFolderPath, TaskName, TaskStarter.StartTime)
            TaskStarter.TaskRunFolder = String.Format("{0}\{1:yyyyMMdd-HHmmss}", TaskName, TaskStarter.StartTime)
            System.IO.Directory.CreateDirectory(TaskStarter.TaskHistoryPath)
            TaskStarter.UpdateTaskHistory("Terminated abnormally", False)
            JobId = Assert.Single(TaskStarter.JobIds)
            TaskStarter.Credentials = CredentialCache.DefaultCredentials
        End Sub

        ''' <summary>Pumps the window's messages and reads the run's Jobs row until done says so or the seconds are up.</summary>
        Public Function WaitForJob(ByVal seconds As Integer, ByVal done As Func(Of Job, Boolean)) As Job
            Dim job As Job = Nothing
            Dim deadline As Date = Now.AddSeconds(seconds)
            Do
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
                Using context As New SharePointContext(ConnectionString)
                    job = context.Jobs.AsNoTracking().Single(Function(j) j.uniqueId = JobId)
                End Using
            Loop Until done(job) OrElse Now > deadline
            Return job
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            host.Abort()
            If savedConfig Is Nothing Then System.IO.File.Delete(configFile) Else System.IO.File.WriteAllText(configFile, savedConfig)
            For Each folder As String In New String() {System.IO.Path.Combine(TaskManagerBase.TasksFolderPath, TaskName), System.IO.Path.Combine(TaskManagerBase.TaskHistoryFolderPath, TaskName)}
                If System.IO.Directory.Exists(folder) Then System.IO.Directory.Delete(folder, True)
            Next
        End Sub

    End Class

End Namespace
