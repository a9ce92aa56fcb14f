Imports System.Reflection
Imports System.Threading
Imports Launcher
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.Models
Imports Pelvera.SPInsight.Core.Models.DataModels

Namespace TaskRunner

    ''' <summary>The runner's tests share its static state and the SharePoint stand-in's farm: they run alone.</summary>
    <CollectionDefinition("Task starter", DisableParallelization:=True)>
    Public Class TaskStarterCollection
    End Class

    ''' <summary>
    ''' A snapshot task (T101) run as Main runs it once the licence check has passed: the Jobs row,
    ''' the window's worker sending the request to the agent (its BroadcastService on a loopback
    ''' port, on a farm in the SharePoint stand-in), and the agent's answers imported by the
    ''' client's callback. Needs a display (xvfb-run) and the SQL Server stand-in on 127.0.0.1,14330.
    ''' </summary>
    <Collection("Task starter")>
    Public Class SnapshotRunTests

        Private Const FarmXml As String =
            "<Farm Name='RunnerFarm'><Server Name='SP01' Role='SingleServerFarm' />" &
            "<CentralAdministration Url='http://ca:2013'><Site Url='/' Title='Central Administration' Owner='CORP\admin' /></CentralAdministration>" &
            "<WebApplication Name='Portal' Url='http://portal'><ContentDatabase Name='WSS_Content' Server='SQL01' />" &
            "  <Site Url='/' Title='Home' Owner='CORP\admin'><User Login='CORP\ann' Name='Ann' /><Permission Login='CORP\ann' Role='Read' />" &
            "    <List Title='Docs' Template='DocumentLibrary'><File Name='plan.docx' Size='2048' /><WorkflowAssociation Name='Approval' Author='CORP\ann' /></List>" &
            "    <Web Url='team' Title='Team'><List Title='Tasks' Template='Tasks'><Item Title='Review' /><WorkflowAssociation Name='Triage' Author='CORP\admin' /></List></Web>" &
            "  </Site>" &
            "  <Site Url='/sites/hr' Title='HR' Owner='CORP\admin' QuotaMaximum='5368709120'><WebTemplate Name='PROJECTROOM#0' Title='Project Room' Id='10001' /><List Title='Forms' Template='DocumentLibrary' /></Site>" &
            "</WebApplication>" &
            "<WebApplication Name='MySites' Url='http://my'><Site Url='/' Title='My' Owner='CORP\admin' /></WebApplication>" &
            "</Farm>"

        <Fact>
        Public Sub SnapshotOfTheFarmIsImportedAndTheJobCompletes()
            Using run As New RunnerRun("Part004 Run ", "SPInsight004_", FarmXml, "localhost")
                Dim settings As TaskSettings = TaskSettings.CreateInstance("", "T101")
                settings.SourceSite.Scope = 0
                settings.SourceSite.URL = "http://portal"
                Dim job As Job = Snapshot(run, settings)

                Assert.Equal("Completed", job.JobStatus)
                Assert.Equal(TaskStatus.Completed, job.Status)
                Dim jobId As Integer = run.JobId
                Using context As New SharePointContext(run.ConnectionString)
                    Dim applications As List(Of String) = context.WebApplications.Where(Function(w) w.JobId = jobId).Select(Function(w) w.Title).ToList()
                    Assert.Contains("Portal", applications)
                    Assert.Contains("MySites", applications)
                    Assert.Contains("Central Administration", applications)
                    Assert.Equal("2013", context.WebApplications.Single(Function(w) w.JobId = jobId AndAlso w.Title = "Central Administration").PortNumber)
                    Assert.Equal(3, context.SiteCollections.Where(Function(s) s.JobId = jobId AndAlso Not s.url.StartsWith("http://ca")).Count())
                    Assert.Contains("http://portal/team", context.Webs.Where(Function(w) w.JobId = jobId).Select(Function(w) w.Url).ToList())
                    Dim lists As List(Of String) = context.Lists.Where(Function(l) l.JobId = jobId).Select(Function(l) l.Title).ToList()
                    Assert.Contains("Tasks", lists)
                    Assert.Contains("Forms", lists)
                    Assert.Contains("plan.docx", context.ListItemMetaDatas.Where(Function(m) m.lists.JobId = jobId AndAlso m.lists.Title = "Docs").Select(Function(m) m.ItemName).ToList())
                    ' A site collection with a 5 GB quota keeps its quota and its web templates.
                    Dim hr As SiteCollection = context.SiteCollections.Single(Function(s) s.JobId = jobId AndAlso s.url = "http://portal/sites/hr")
                    Assert.Equal(5368709120L, hr.StorageMaximumLevel)
                    Assert.Contains("Project Room", hr.CustomWebTemplates.Select(Function(t) t.Title))
                    Dim association As WorkflowAssociation = context.WorkflowAssociations.Single(Function(w) w.List.JobId = jobId AndAlso w.List.Title = "Docs")
                    Assert.Equal("Approval", association.Name)
                    Assert.Equal("CORP\ann", association.Author)
                    ' The agent sends no StatusUrl: stored empty, not as the value read before it
                    Assert.Equal("", association.StatusUrl)
                    ' One by the site collection's administrator, who has no permissions on the web, keeps its name and author
                    Dim triage As WorkflowAssociation = context.WorkflowAssociations.Single(Function(w) w.List.JobId = jobId AndAlso w.List.Title = "Tasks")
                    Assert.Equal("Triage", triage.Name)
                    Assert.Equal("CORP\admin", triage.Author)
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub SnapshotOfAListTakenWithTheWizardIsImported()
            Using run As New RunnerRun("Part004 List ", "SPInsight004L_", FarmXml, "localhost")
                ' The list as the wizard's content step saves it: its web, its id and the connected user's id on the site
                Dim settings As TaskSettings = TaskSettings.CreateInstance("", "T101")
                Using site As New Microsoft.SharePoint.SPSite("http://portal/team")
                    settings.SourceSite.WebId = site.OpenWeb().ID.ToString()
                    settings.SourceSite.ListId = site.OpenWeb().Lists("Tasks").ID.ToString()
                    settings.SourceSite.UserId = site.RootWeb.AllUsers("CORP\ann").ID.ToString()
                End Using
                settings.SourceSite.Scope = 3
                settings.SourceSite.URL = "http://portal/team/Lists/Tasks"
                Dim job As Job = Snapshot(run, settings)

                Assert.Equal("Completed", job.JobStatus)
                Using context As New SharePointContext(run.ConnectionString)
                    Assert.Equal({"Tasks"}, context.Lists.Where(Function(l) l.JobId = run.JobId).Select(Function(l) l.Title).ToArray())
                    Assert.Equal(1, context.ListItemMetaDatas.Where(Function(m) m.lists.JobId = run.JobId).Count())
                End Using
            End Using
        End Sub

        ''' <summary>Saves the T101 task for the run's agent and runs it as the runner does, until the job completes.</summary>
        Private Shared Function Snapshot(run As RunnerRun, settings As TaskSettings) As Job
            settings.TaskName = run.TaskName
            settings.SourceAgent.AgentName = "localhost"
            settings.SourceAgent.AgentPortNumber = run.Port.ToString()
            settings.TaskType = "T101"
            settings.InventoryCustomization.Settings = "Full"
            settings.Save()

            run.StartTask()

            ' The window's TaskStart, which its Load calls once the hub is connected; the window's
            ' thread keeps pumping messages while the worker runs and the answers come in
            Using taskForm As System.Windows.Forms.Form = New Pelvera.SPInsight.MainForm()
                Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
                taskForm.GetType().GetMethod("TaskStart", flags).Invoke(taskForm, Nothing)
                Dim worker As Thread = CType(taskForm.GetType().GetField("m_TaskRunnerThread", flags).GetValue(taskForm), Thread)
                Return run.WaitForJob(180, Function(j) Not worker.IsAlive AndAlso j.Status = TaskStatus.Completed)
            End Using
        End Function

    End Class

End Namespace
