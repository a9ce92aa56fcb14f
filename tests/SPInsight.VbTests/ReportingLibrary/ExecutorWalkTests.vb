Imports System.Collections.Generic
Imports System.Xml.Linq
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Reporting

Namespace ReportingLibrary
    ''' <summary>
    ''' ReportScopeExecutor's walk over each category and scope, on a farm with two web
    ''' applications: which webs, lists and web applications it hands to the collector.
    ''' </summary>
    <CollectionDefinition("SharePoint farm", DisableParallelization:=True)>
    Public Class SharePointFarmCollection
        Implements ICollectionFixture(Of ReportDatabase)
    End Class

    <Collection("SharePoint farm")>
    Public Class ExecutorWalkTests

        Private Class RecordingCollector
            Implements ICollectReport

            Public ReadOnly Visits As New List(Of String)

            Public Sub CollectReportData(web As SPWeb, Optional list As SPList = Nothing, Optional listItem As SPListItem = Nothing, Optional webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
                If webApplication IsNot Nothing Then
                    Visits.Add(webApplication.Name)
                ElseIf list IsNot Nothing Then
                    Visits.Add(web.Url & "|" & list.Title)
                ElseIf web IsNot Nothing Then
                    Visits.Add(web.Url)
                Else
                    Visits.Add("-")
                End If
            End Sub
        End Class

        Friend Shared Function TwoWebApplicationFarm() As SPFarm
            Dim farm As SPFarm = FarmLoader.Load(XDocument.Parse(
                "<Farm>" &
                "<CentralAdministration Name='Central Administration' Url='http://ca:2013'><Site Url='/' Title='Central Administration' Owner='CORP\admin' /></CentralAdministration>" &
                "<WebApplication Name='Portal' Url='http://portal'>" &
                "  <Site Url='/' Title='Home' Owner='CORP\admin'>" &
                "    <User Login='CORP\ann' Name='Ann' />" &
                "    <Group Name='Team Members' Role='Contribute'><Member Login='CORP\ann' /></Group>" &
                "    <List Title='Docs' Template='DocumentLibrary'><File Name='plan.docx' Size='2048' /></List>" &
                "    <Web Url='team' Title='Team'>" &
                "      <List Title='Tasks' Template='Tasks' />" &
                "      <List Title='Issues' Template='GenericList' />" &
                "      <Web Url='sub' Title='Sub' UniquePermissions='true'><Permission Login='CORP\bob' Role='Read' /><List Title='Notes' Template='GenericList' /></Web>" &
                "    </Web>" &
                "  </Site>" &
                "  <Site Url='/sites/hr' Title='HR' Owner='CORP\admin'><List Title='Forms' Template='DocumentLibrary' /></Site>" &
                "</WebApplication>" &
                "<WebApplication Name='MySites' Url='http://my'>" &
                "  <Site Url='/' Title='My' Owner='CORP\admin'><List Title='Photos' Template='DocumentLibrary' /></Site>" &
                "</WebApplication>" &
                "</Farm>"))
            For Each app As SPWebApplication In farm.ContentService.WebApplications
                app.JobDefinitions.Add(New SPJobDefinition("job-change-log-expiration") With {.LastRunTime = Date.Now.AddDays(-1)})
            Next
            Return farm
        End Function

        <Theory>
        <InlineData("Site", 1, "http://portal/team", "Walk", "http://portal/team")>
        <InlineData("Site", 2, "http://portal/team", "Walk", "http://portal/team;http://portal/team/sub")>
        <InlineData("Site", 3, "http://portal", "Walk", "http://portal;http://portal/team;http://portal/team/sub;http://portal/sites/hr")>
        <InlineData("List", 1, "http://portal/team/Lists/Tasks", "Walk", "http://portal/team|Tasks")>
        <InlineData("List", 2, "http://portal/team", "Walk", "http://portal/team|Tasks;http://portal/team|Issues")>
        <InlineData("List", 3, "http://portal/team", "Walk", "http://portal/team|Tasks;http://portal/team|Issues;http://portal/team/sub|Notes")>
        <InlineData("List", 4, "http://portal", "Walk", "http://portal|User Information List;http://portal|Docs;http://portal/team|Tasks;http://portal/team|Issues;http://portal/team/sub|Notes;http://portal/sites/hr|User Information List;http://portal/sites/hr|Forms")>
        <InlineData("Web Application", 1, "http://my", "Walk", "MySites")>
        <InlineData("Web Application", 2, "http://my", "Walk", "Portal;MySites;Central Administration")>
        <InlineData("No Scope", 1, "http://portal", "Walk", "-")>
        <InlineData("No Scope", 2, "http://portal", "Inaccessible Objects", "http://portal;http://portal/sites/hr")>
        Public Sub ExecutorVisitsTheObjectsOfTheCategoryAndScope(category As String, scope As Integer, url As String, reportName As String, expected As String)
            SPFarm.Local = TwoWebApplicationFarm()
            ' The request as the agent parses it; the walk is then run with a collector that records.
            Dim manager As IReportManager = AgentRequest.NewManager("Get-ConfigurationReports", reportName, scope, url)
            AgentRequest.ParseRequest(manager)
            manager.Category = category
            Dim collector As New RecordingCollector()

            Dim executor As New ReportScopeExecutor(manager)
            executor.Execute(collector)

            Assert.Equal(expected, String.Join(";", collector.Visits))
        End Sub

        <Fact>
        Public Sub WebApplicationWalksLeaveOutTheSiteCollectionsWhereTheJobUserIsNoUser()
            SPFarm.Local = TwoWebApplicationFarm()
            ' Ann is a user of the portal's root site collection and no user of the HR site collection.
            Dim ann As Integer
            Using site As New SPSite("http://portal")
                ann = site.RootWeb.EnsureUser("CORP\ann").ID
            End Using
            ' A site, a list and a no-scope report over the whole web application, each asked for by Ann.
            For Each walk As Tuple(Of String, Integer, String) In {Tuple.Create("Site", 3, "Walk"), Tuple.Create("List", 4, "Walk"), Tuple.Create("No Scope", 2, "Inaccessible Objects")}
                Dim manager As IReportManager = AgentRequest.NewManager("Get-ConfigurationReports", walk.Item3, walk.Item2, "http://portal", user:=ann)
                AgentRequest.ParseRequest(manager)
                manager.Category = walk.Item1
                Dim collector As New RecordingCollector()

                Dim executor As New ReportScopeExecutor(manager)
                executor.Execute(collector)

                Assert.Equal("http://portal", collector.Visits.First().Split("|"c)(0))
                Assert.DoesNotContain(collector.Visits, Function(visit) visit.StartsWith("http://portal/sites/hr"))
            Next
        End Sub
    End Class
End Namespace
