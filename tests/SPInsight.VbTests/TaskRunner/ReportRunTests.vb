Imports System.Reflection
Imports Launcher
Imports Pelvera.SPInsight.Core
Imports Pelvera.SPInsight.Core.Models
Imports Pelvera.SPInsight.Core.Models.DataModels

Namespace TaskRunner

    ''' <summary>
    ''' An audit report task (T106) saved as the desktop app saves it and run as Main runs it once the
    ''' licence check has passed: its window's worker sends the report to the agent that the database
    ''' names for the site (the agent's BroadcastService on a loopback port, on a farm in the SharePoint
    ''' stand-in), the agent stores the report's rows and its completion ends the Jobs row. Needs a
    ''' display (xvfb-run) and the SQL Server stand-in on 127.0.0.1,14330.
    ''' </summary>
    <Collection("Task starter")>
    Public Class ReportRunTests

        Private Const FarmXml As String =
            "<Farm Name='AuditFarm'><CentralAdministration Url='http://ca:2013'><Site Url='/' Title='Central Administration' Owner='CORP\admin' /></CentralAdministration>" &
            "<WebApplication Name='Portal' Url='http://portal'><Site Url='/' Title='Home' Owner='CORP\admin'><User Login='CORP\ann' Name='Ann' />" &
            "  <List Title='Docs' Template='DocumentLibrary'><File Name='plan.docx' Size='2048' /></List>" &
            "</Site></WebApplication></Farm>"

        <Fact>
        Public Sub AuditReportTaskStoresTheAgentsRowsAndCompletes()
            Using run As New RunnerRun("Part004 Audit ", "SPInsight004A_", FarmXml, "127.0.0.1")
                Using site As New Microsoft.SharePoint.SPSite("http://portal")
                    Dim docs As Microsoft.SharePoint.SPList = site.RootWeb.Lists("Docs")
                    docs.Audit.AuditFlags = Microsoft.SharePoint.SPAuditMaskType.CheckIn
                    docs.RootFolder.Files("plan.docx").CheckOut()
                    docs.RootFolder.Files("plan.docx").CheckIn("reviewed")
                End Using

                ' The agent as provisioning stores it: the site's farm and the agent's address
                Using context As New SharePointContext(run.ConnectionString)
                    Dim site As New ProvisionSiteCollection With {.Url = "http://portal", .UniqueId = Guid.NewGuid()}
                    Dim application As New ProvisionWebApplication With {.Title = "Portal", .UniqueId = Guid.NewGuid(), .ProvisionSiteCollections = New List(Of ProvisionSiteCollection) From {site}}
                    Dim agent As New ProvisionAgent With {.AgentId = "", .ServerName = "127.0.0.1", .Port = run.Port.ToString(), .FarmType = "SharePoint"}
                    context.ProvisionFarms.Add(New ProvisionFarm With {.Name = "AuditFarm", .UniqueId = Guid.NewGuid(), .ProvisionAgents = New List(Of ProvisionAgent) From {agent}, .ProvisionWebApplications = New List(Of ProvisionWebApplication) From {application}})
                    context.SaveChanges()
                End Using

                ' The report as the desktop app's report page saves it
                Dim settings As TaskSettings = TaskSettings.CreateInstance("", "T106")
                settings.TaskName = run.TaskName
                settings.SourceTaskName = run.TaskName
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

                run.StartTask()
                Assert.Equal("T106", TaskStarter.TaskType)

                ' The window Main opens for T106; its Load starts the worker once the desktop app's hub
                ' answers, which is not here, so the test starts it as Load would
                Dim job As Job
                Using taskForm As New Pelvera.SPInsight.AuditReportsForm()
                    GetType(Pelvera.SPInsight.PolicyReportsForm).GetMethod("TaskStart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(taskForm, Nothing)
                    job = run.WaitForJob(120, Function(j) j.Status = TaskStatus.Completed)
                End Using

                Assert.Equal(TaskStatus.Completed, job.Status)
                Assert.Equal("Completed", job.JobStatus)
                Using context As New SharePointContext(run.ConnectionString)
                    Dim rows = context.ReportAuditCheckedInItems.Where(Function(r) r.jobId = run.JobId).ToList()
                    Assert.Equal({"http://portal/Docs/plan.docx|Document|plan.docx"}, rows.Select(Function(r) r.item_URL & "|" & r.item_Type & "|" & r.item_Name))
                End Using
            End Using
        End Sub

    End Class

End Namespace
