Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Reporting

Namespace ReportingLibrary
    ''' <summary>
    ''' One collector of each report family, asked for as the desktop asks the agent: the request
    ''' goes to the agent's own request manager, which runs the collector on a small farm; the
    ''' tests check the rows it stored for the job. (The families that the agent's ReportFamilyTests
    ''' already run are not repeated here.)
    ''' </summary>
    <Collection("SharePoint farm")>
    Public Class CollectorFamilyTests
        Private ReadOnly _db As ReportDatabase
        Private Const June As String = "<DateRange>Custom Date</DateRange><StartDate>2026-06-01</StartDate><EndDate>2026-06-30</EndDate>"

        Public Sub New(db As ReportDatabase)
            _db = db
            SPFarm.Local = ExecutorWalkTests.TwoWebApplicationFarm()
        End Sub

        Private Sub Run(job As String, reportName As String, scope As Integer, url As String, Optional more As String = "")
            AgentRequest.ProcessRequest(AgentRequest.NewManager(job, reportName, scope, url, _db.ConnectionString, more))
        End Sub

        <Fact>
        Public Sub ManagedPathsStoresThePathsOfEveryWebApplication()
            Run("Get-ConfigurationReports", "Managed Paths", 1, "http://portal")

            Assert.Equal({"Portal|2|/|Explicit", "Portal|2|/sites|WildcardInclusion", "MySites|2|/|Explicit", "MySites|2|/sites|WildcardInclusion", "Central Administration|2|/|Explicit", "Central Administration|2|/sites|WildcardInclusion"}, _db.Rows("ReportManagedPaths", "42", "Web_Application", "Number_of_Managed_Paths", "Managed_Path_Name", "Managed_Path_Type"))
        End Sub

        <Fact>
        Public Sub ListActivityStoresTheLastChangeOfTheList()
            Dim since As String = "<DateRange>Custom Date</DateRange><StartDate>" & Date.Now.ToString("s") & "</StartDate><EndDate>" & Date.Today.ToString("s") & "</EndDate>"
            Using site As New SPSite("http://portal/team")
                Dim item As SPListItem = site.OpenWeb().Lists("Issues").Items.Add()
                item("Title") = "Printer jam"
                item.Update()
            End Using

            Run("Get-UsageReports", "List Activity", 1, "http://portal/team/Lists/Issues", since)

            Assert.Equal({"http://portal/team/Lists/Issues|Issues|1_.000"}, _db.Rows("ReportListActivity", "42", "List_URL", "List_Name", "Last_Activity_Item_Name"))
        End Sub

        <Fact>
        Public Sub LastModifiedItemsReadsTheNextPageOfChangesFromTheSameList()
            Dim since As String = "<DateRange>Custom Date</DateRange><StartDate>" & Date.Now.ToString("s") & "</StartDate><EndDate>" & Date.Today.ToString("s") & "</EndDate>"
            ' A full page of 1000 updates to the list's issues (the second one deleted since), then an
            ' update to the task of the first issue's ID in the web's other list.
            Using site As New SPSite("http://portal/team")
                Dim issues As SPList = site.OpenWeb().Lists("Issues")
                Dim kept As SPListItem = issues.Items.Add()
                kept("Title") = "Printer jam"
                kept.Update()
                Dim dropped As SPListItem = issues.Items.Add()
                dropped("Title") = "Old request"
                dropped.Update()
                Dim task As SPListItem = site.OpenWeb().Lists("Tasks").Items.Add()
                task("Title") = "Call vendor"
                task.Update()
                kept.Update()
                For i As Integer = 1 To 999
                    dropped.Update()
                Next
                dropped.Delete()
                task.Update()
            End Using

            Run("Get-AuditReports", "Last Modified Items", 1, "http://portal/team/Lists/Issues", since)

            Assert.Equal({"http://portal/team/Lists/Issues/1_.000"}, _db.Rows("ReportLastModifiedItems", "42", "Item_URL"))
            Assert.Equal({"Printer jam"}, _db.Rows("ReportLastModifiedItems", "42", "Item_Name"))
        End Sub

        <Fact>
        Public Sub ListItemSummaryStoresTheNumberOfAttachmentsOfAnItem()
            Using site As New SPSite("http://portal/team")
                Dim item As SPListItem = site.OpenWeb().Lists("Issues").Items.Add()
                item("Title") = "Printer jam"
                item.Attachments.Add("photo.jpg", New Byte(9) {})
                item.Attachments.Add("log.txt", New Byte(9) {})
                item.Update()
            End Using

            Run("Get-UsageReports", "List Item Summary", 1, "http://portal/team/Lists/Issues")

            Assert.Equal({"Printer jam|2"}, _db.Rows("ReportListItemSummary", "42", "Item_Name", "Attachments"))
        End Sub

        <Fact>
        Public Sub ListReportsStoreTheUrlsOfTheListsItemsAndFoldersOfSubwebsAndSiteCollections()
            ' A library, a folder and a file of the /sites/hr site collection, readable by Ann.
            Using site As New SPSite("http://portal/sites/hr")
                Dim reader As New SPRoleAssignment(site.RootWeb.EnsureUser("CORP\ann"))
                reader.RoleDefinitionBindings.Add(site.RootWeb.RoleDefinitions("Read"))
                site.RootWeb.RoleAssignments.Add(reader)
                site.RootWeb.Lists("Forms").RootFolder.SubFolders.Add("Leave")
                site.RootWeb.Lists("Forms").RootFolder.Files.Add("request.docx", New Byte(9) {})
            End Using

            ' The request carries <ListTemplates>All</ListTemplates>, as the desktop saves the report's "All".
            Run("Get-MigrationPlanning", "List Inventory", 3, "http://portal/team")
            Run("Get-SecurityReports", "List Item Security", 1, "http://portal/sites/hr/Forms")
            Run("Get-SecurityReports", "List Folders Security", 1, "http://portal/sites/hr/Forms")

            Assert.Equal({"Tasks|http://portal/team/Lists/Tasks/AllItems.aspx", "Issues|http://portal/team/Lists/Issues/AllItems.aspx", "Notes|http://portal/team/sub/Lists/Notes/AllItems.aspx"}, _db.Rows("ReportListInventory", "42", "ListTitle", "ListURL").Distinct())
            Assert.Equal({"http://portal/sites/hr/Forms/request.docx|CORP\ann|Read"}, _db.Rows("ReportListItemSecurity", "42", "Item_URL", "Groups_Or_Users", "Permission_Levels"))
            Assert.Equal({"http://portal/sites/hr/Forms/Leave|CORP\ann|Read"}, _db.Rows("ReportListFoldersSecurity", "42", "Folder_URL", "Groups_Or_Users", "Permission_Levels"))
        End Sub

        <Fact>
        Public Sub DeletedUsersInADStoresWhereTheDeletedUserHasAccess()
            _db.Execute("INSERT INTO ReportDeletedUsersInAD ([jobId], [Login_Name], [Display_Name]) VALUES (42, 'CORP\ann', 'Ann')")

            Run("Get-SecurityReports", "Deleted Users in AD", 1, "http://portal", "<ReportADScope>ADSiteSearchScope</ReportADScope>")

            Assert.Equal({"http://portal|Site|Contribute|CORP\ann"}, _db.Rows("ReportDeletedSiteDetails", "42", "URL", "Type", "Permission_Levels", "Login_Name"))
            Assert.Equal({"CORP\ann|1 object"}, _db.Rows("ReportDeletedUsersInAD", "42", "Login_Name", "Permissions_Count"))
        End Sub

        <Fact>
        Public Sub EffectivePermissionsOfListsStoresTheRightsOfEachRequestedUser()
            ' Ann's assignment on the sub-web binds no permission level: its row names the list all the same.
            Using site As New SPSite("http://portal/team/sub")
                site.OpenWeb().RoleAssignments.Add(site.OpenWeb().EnsureUser("CORP\ann"))
            End Using
            ' The desktop saves the selected users as logins separated by ";".
            Run("Get-SecurityReports", "Effective Permissions of Lists", 3, "http://portal/team", "<ReportADUsers>CORP\ann;CORP\bob</ReportADUsers>")

            Assert.Equal({"Tasks|CORP\ann|Contribute|Team Members", "Issues|CORP\ann|Contribute|Team Members", "Notes|CORP\ann||Given directly", "Notes|CORP\bob|Read|Given directly"}, _db.Rows("ReportEffectivePermissionsOfLists", "42", "List_Name", "User_Or_Group", "Permission_Levels", "Permission_Inherited_From"))

            ' The desktop's default: every user of the site collection, here on a list of a sub-web.
            Run("Get-SecurityReports", "Effective Permissions of Lists", 1, "http://portal/team/sub/Lists/Notes", "<ReportADUsers>All users/groups in the site collection</ReportADUsers>")

            Assert.Equal("http://portal/team/sub|Sub|Notes|CORP\bob", _db.Rows("ReportEffectivePermissionsOfLists", "42", "Web_URL", "Web_Title", "List_Name", "User_Or_Group").Last())
        End Sub

        <Fact>
        Public Sub EffectivePermissionsOfSitesStoresADomainGroupOfTheSiteUsersOnce()
            ' A domain group of readers, a site user and so in the user information list; a directory server is named.
            SPFarm.Local = FarmLoader.Load(Xml.Linq.XDocument.Parse("<Farm><WebApplication Name='Portal' Url='http://portal'><Site Url='/' Title='Home' Owner='CORP\admin'><Permission Login='CORP\readers' Role='Read' /></Site></WebApplication></Farm>"))
            Using site As New SPSite("http://portal")
                site.RootWeb.EnsureUser("CORP\readers").IsDomainGroup = True
            End Using

            Run("Get-SecurityReports", "Effective Permissions of Sites", 1, "http://portal", "<ReportADUsers>All users/groups in the site collection</ReportADUsers><ADServerName>localhost</ADServerName>")

            Assert.Equal({"CORP\readers|Read"}, _db.Rows("ReportEffectivePermissionsOfSites", "42", "User_Or_Group", "Permission_Levels").Where(Function(r) r.StartsWith("CORP\readers|")))
        End Sub

        <Fact>
        Public Sub EffectivePermissionsOfUsersStoresTheListsOfAUserWhoseAssignmentBindsNoLevel()
            ' Ann's assignment on the sub-web binds no permission level; its list inherits it.
            Using site As New SPSite("http://portal/team/sub")
                site.OpenWeb().RoleAssignments.Add(site.OpenWeb().EnsureUser("CORP\ann"))
            End Using

            Run("Get-SecurityReports", "Effective Permissions of Users", 1, "http://portal/team/sub", "<ReportADScope>ADListSearchScope</ReportADScope><ReportADUsers>CORP\ann</ReportADUsers>")

            Assert.Equal({"http://portal/team/sub/Lists/Notes|Notes|CORP\ann|List|"}, _db.Rows("ReportEffectivePermissionsOfUsers", "42", "URL", "Title", "UserOrGroup", "ObjectType", "PermissionLevels"))
        End Sub

        <Fact>
        Public Sub SearchPropertiesStoreEachPropertyOfTheSearchApplication()
            Dim app As New Microsoft.Office.Server.Search.Administration.SearchServiceApplication("Search Service Application")
            Microsoft.Office.Server.Search.Administration.SearchService.Service.SearchApplications.Add(app)
            Dim category = New Microsoft.Office.Server.Search.Administration.Schema(app).AllCategories.Create("SharePoint", Guid.NewGuid())
            category.CreateCrawledProperty("ows_Title", False, category.Propset, 31)
            Call New Microsoft.Office.Server.Search.Administration.Schema(app).AllManagedProperties.Create("Department", Microsoft.Office.Server.Search.Administration.ManagedDataType.Text)

            Run("Get-ConfigurationReports", "Search Application Crawled Properties", 1, "http://portal")

            Assert.Equal({"Search Service Application|SharePoint|ows_Title|Text|False"}, _db.Rows("ReportSearchApplicationCrawledProperties", "42", "ServiceName", "CategoryName", "PropertyName", "Type", "IncludedInIndex"))
            Run("Get-ConfigurationReports", "Search Application Managed Properties", 1, "http://portal")
            Assert.Equal({"Search Service Application|Department|Text"}, _db.Rows("ReportSearchApplicationManagedProperties", "42", "ServiceName", "PropertyName", "Type"))
        End Sub

        <Fact>
        Public Sub WebPartsStoresTheWebPartsOfTheGallery()
            Using site As New SPSite("http://portal")
                Dim gallery As SPList = site.RootWeb.Lists.Add("Web Part Gallery", "", "_catalogs/wp", SPListTemplateType.WebPartCatalog)
                gallery.RootFolder.Files.Add("ContentEditor.webpart", New Byte(2047) {})
            End Using

            Run("Get-ConfigurationReports", "Web Parts", 1, "http://portal")

            Assert.Equal({"http://portal|ContentEditor.webpart|_catalogs/wp|2"}, _db.Rows("ReportConfigWebParts", "42", "Web_URL", "Web_Part_Name", "Parent_Folder", "Size"))
        End Sub

        <Fact>
        Public Sub WebPartsUtilizationStoresTheGalleryWebPartsOnceForEachWeb()
            Using site As New SPSite("http://portal")
                Dim gallery As SPList = site.RootWeb.Lists.Add("Web Part Gallery", "", "_catalogs/wp", SPListTemplateType.WebPartCatalog)
                gallery.RootFolder.Files.Add("ContentEditor.webpart", New Byte(2047) {})
            End Using

            ' The team web and its sub-web, both in the site collection of the gallery.
            Run("Get-UsageReports", "Web Parts Utilization", 2, "http://portal/team")

            Assert.Equal({"http://portal/team|ContentEditor.webpart", "http://portal/team/sub|ContentEditor.webpart"}, _db.Rows("ReportWebPartsUtilization", "42", "Web_URL", "Web_Part_Name"))
        End Sub

        <Fact>
        Public Sub SitePermissionsStoresTheWebThatAnInheritingSiteTakesItsPermissionsFrom()
            Run("Get-SecurityReports", "Site Permissions", 1, "http://portal/team")

            Assert.Equal({"http://portal/team|False|http://portal"}, _db.Rows("ReportSitePermissions", "42", "Web_URL", "Unique", "Unique_Ancestor"))
        End Sub

        <Fact>
        Public Sub SiteColumnsSiteTemplatesAndSeoPropertiesStoreWhatTheFarmDefinesOnTheWeb()
            SPFarm.Local = FarmLoader.Load(Xml.Linq.XDocument.Parse(
                "<Farm><FeatureDefinition Id='f6924d36-2fa8-4f0b-b16d-06b7250180fa' Name='PublishingSite' Scope='Site' />" &
                "<WebApplication Name='Portal' Url='http://portal'><Site Url='/' Title='Home' Owner='CORP\admin'>" &
                "<WebTemplate Name='PROJECT#0' Title='Contoso Project' Category='Contoso' Id='10001' />" &
                "<Field Name='Region' Type='Choice' Group='Contoso' Required='true' Default='North' />" &
                "<ContentType Name='Contract' Parent='Document'><FieldRef Name='Region' /></ContentType>" &
                "<List Title='Pages' Template='DocumentLibrary'><File Name='about.aspx' Title='About' SeoBrowserTitle='About us' SeoMetaDescription='Who we are' SeoKeywords='team' RobotsNoIndex='True' /></List>" &
                "</Site></WebApplication></Farm>"))

            Run("Get-ConfigurationReports", "Site Columns", 1, "http://portal")
            Run("Get-ConfigurationReports", "Site Templates", 1, "http://portal")
            Run("Get-ConfigurationReports", "SEO Properties", 1, "http://portal")

            Assert.Equal({"http://portal|Region|Choice|Contoso|True|North|Contract"}, _db.Rows("ReportSiteColumns", "42", "Web_URL", "Column_Name", "Type_Internal_Name", "Group", "Required", "Default_Value", "Used_In_Web_Content_Types"))
            Assert.Equal("http://portal|Contoso|Contoso Project|PROJECT#0|10001", _db.Rows("ReportSiteTemplates", "42", "Web_URL", "Category", "Template_Title", "Template_Name", "Template_ID").Last())
            Assert.Equal({"http://portal/Pages/about.aspx|About|About us|Who we are|team|True"}, _db.Rows("ReportSEOProperties", "42", "PageUrl", "PageTitle", "BrowserTitle", "MetaDescription", "Keywords", "ExcludeFromSearchEngines"))
        End Sub

        <Fact>
        Public Sub QuotasAndThrottlingStoreTheTemplatesAndSettingsTheFarmFileNames()
            SPFarm.Local = FarmLoader.Load(Xml.Linq.XDocument.Parse(
                "<Farm><QuotaTemplate Name='Team 500 MB' StorageMaximumLevel='524288000' /><QuotaTemplate Name='Team 2 GB' StorageMaximumLevel='2147483648' />" &
                "<WebApplication Name='Portal' Url='http://portal' MaxItemsPerThrottledOperation='10000' DefaultQuotaTemplate='Team 2 GB'>" &
                "<Site Url='/' Title='Home' Owner='CORP\admin' QuotaTemplate='Team 2 GB' /><Site Url='/sites/hr' Title='HR' Owner='CORP\admin' QuotaTemplate='Team 500 MB' />" &
                "</WebApplication></Farm>"))

            Run("Get-PolicyReports", "Site Collection Quotas and Locks", 1, "http://portal")
            Run("Get-PolicyReports", "Resource Throttling Settings", 1, "http://portal")
            Run("Get-ConfigurationReports", "Web Application General Settings", 1, "http://portal")

            Assert.Equal({"http://portal|Team 2 GB|2048", "http://portal/sites/hr|Team 500 MB|500"}, _db.Rows("ReportSiteCollectionQuotasAndLocks", "42", "SiteURL", "QuotaTemplate", "StorageMaximumLevelinMB"))
            Assert.Equal({"Portal|10000"}, _db.Rows("ReportResourceThrottlingSettings", "42", "WebApplication", "ListViewThreshold"))
            Assert.Equal({"Portal|Team 2 GB"}, _db.Rows("ReportWebApplicationGeneralSettings", "42", "Web_Application", "Default_Quota_Template"))
        End Sub

        <Fact>
        Public Sub GeneralSettingsNameTheDefaultTimeZoneByItsId()
            ' The hive's CONFIG/timezone.xml, whose zones are not in the order of their IDs.
            Dim hive As String = Path.Combine(Path.GetTempPath(), "hive_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Path.Combine(hive, "CONFIG"))
            File.WriteAllText(Path.Combine(hive, "CONFIG", "timezone.xml"), "<RegionalSettings><TimeZones><TimeZone ID='13' Name='(GMT-08:00) Pacific Time' />" &
                "<TimeZone ID='2' Name='(GMT) Greenwich Mean Time' /><TimeZone ID='14' Name='(GMT-09:00) Alaska' /></TimeZones></RegionalSettings>")
            SPFarm.Local = FarmLoader.Load(Xml.Linq.XDocument.Parse("<Farm><WebApplication Name='Portal' Url='http://portal' DefaultTimeZone='2'><Site Url='/' Title='Home' Owner='CORP\admin' /></WebApplication></Farm>"))
            Environment.SetEnvironmentVariable("SPSTUB_HIVE", hive)
            Using db As New ReportDatabase()
                Try
                    AgentRequest.ProcessRequest(AgentRequest.NewManager("Get-ConfigurationReports", "Web Application General Settings", 1, "http://portal", db.ConnectionString))

                    Assert.Equal({"Portal|(GMT) Greenwich Mean Time"}, db.Rows("ReportWebApplicationGeneralSettings", "42", "Web_Application", "Default_Time_Zone"))
                Finally
                    Environment.SetEnvironmentVariable("SPSTUB_HIVE", Nothing)
                    Directory.Delete(hive, True)
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub UsageReportsFollowTheIISLogThatTheDesktopStoresForTheJob()
            ' The desktop's settings (its database, the IIS log folder) and a W3C log of two users,
            ' two pages and two months, and a page of "Shared Documents" in December.
            Dim files As String() = {Path.Combine(Pelvera.SPInsight.Core.TaskManagerBase.ConfigFolderPath, "ConfigurationSettings.xml"), Pelvera.SPInsight.Core.TaskBase.GetIISLogFileInfo()}
            Dim saved As String() = Array.ConvertAll(files, Function(f) If(File.Exists(f), File.ReadAllText(f), Nothing))
            Dim logs As String = Path.Combine(Path.GetTempPath(), "iislogs_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(logs)
            File.WriteAllLines(Path.Combine(logs, "u_ex2610.log"), {"#Fields: date time s-ip cs-method cs-uri-stem cs-uri-query s-port cs-username c-ip",
                "2026-10-30 09:00:00 10.0.0.1 GET /team/Lists/Issues/AllItems.aspx - 80 CORP\ann 10.0.0.5",
                "2026-11-02 10:00:00 10.0.0.1 GET /team/Lists/Issues/AllItems.aspx - 80 CORP\bob 10.0.0.6",
                "2026-11-03 11:00:00 10.0.0.1 GET /team/Lists/Issues/DispForm.aspx ID=1 80 CORP\ann 10.0.0.5",
                "2026-11-03 12:00:00 10.0.0.1 GET /team/Lists/Issues/DispForm.aspx ID=1 80 CORP\bob 10.0.0.6",
                "2026-11-04 09:00:00 10.0.0.1 GET /sites/hr/default.aspx - 80 CORP\ann 10.0.0.5",
                "2026-12-01 09:00:00 10.0.0.1 GET /team/Shared%20Documents/Forms/AllItems.aspx - 80 CORP\cat 10.0.0.7"})
            Using site As New SPSite("http://portal/team")
                site.OpenWeb().Lists.Add("Documents", "", "Shared Documents", SPListTemplateType.DocumentLibrary)
            End Using
            Using db As New ReportDatabase()
                Try
                    Pelvera.SPInsight.Core.Models.ConfigurationSettings._filePath = Pelvera.SPInsight.Core.TaskManagerBase.ConfigFolderPath
                    Dim configuration As New Pelvera.SPInsight.Core.Models.ConfigurationSettings()
                    configuration.SourceSQL.ServerName = New SqlClient.SqlConnectionStringBuilder(db.ConnectionString).DataSource
                    configuration.SourceSQL.DatabaseName = New SqlClient.SqlConnectionStringBuilder(db.ConnectionString).InitialCatalog
                    configuration.SourceSQL.AuthenticationMode = "SQL Server Authentication"
                    configuration.SourceSQL.Username = "sa"
                    Assert.True(Pelvera.SPInsight.Core.ProfileManagerBase.AddProfile("sa", "StandIn1"))
                    Assert.True(configuration.Save())
                    Dim iis As New Pelvera.SPInsight.Core.Models.IISSettings()
                    iis.IISLogList.Add(New Pelvera.SPInsight.Core.Models.IISSettings.IISSettingsClass With {.FrontEndServer = "WFE1", .IISPath = logs, .AgentName = "agent"})
                    Assert.True(iis.Save())
                    ' As the runner asks for usage: the URL table (TaskRunnerCore's statement), the
                    ' agent's WebInstanceID filling it, then the desktop's callback storing the job's
                    ' IIS log before it sends the report requests.
                    db.Execute("Create table ReportListOfURL ([id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500))")
                    AgentRequest.ProcessRequest(AgentRequest.NewManager("Get-WebInstanceID", "Site Hits Summary", 1, "http://portal", db.ConnectionString))
                    Dim prop As New Pelvera.SPInsight.Core.Models.ReportProperties("Site Hits Summary", "http://portal/team", 1, "CORP\admin") With {.DateRange = "Custom Date", .StartDate = #10/1/2026#, .EndDate = #11/30/2026#}
                    AgentRequest.OnOwnThread(Sub() Call New Pelvera.SPInsight.Common.CommonFunctions().ProcessIISLog(prop, 42, "", ""))

                    ' The page saves the users picked for User Visits as logins joined with ";".
                    AgentRequest.ProcessRequest(AgentRequest.NewManager("Get-AuditReports", "User Visits", 1, "http://portal/team", db.ConnectionString, "<ReportADUsers>CORP\ann;CORP\bob</ReportADUsers><ReportADScope>ADSiteSearchScope</ReportADScope>"))
                    ' And with the page's default, "All users": each user of the site collection who visited.
                    AgentRequest.ProcessRequest(AgentRequest.NewManager("Get-AuditReports", "User Visits", 1, "http://portal/team", db.ConnectionString, "<ReportADUsers>All users/groups in the site collection</ReportADUsers><ReportADScope>ADSiteSearchScope</ReportADScope>"))
                    AgentRequest.ProcessRequest(AgentRequest.NewManager("Get-UsageReports", "Inactive Users", 1, "http://portal/team", db.ConnectionString))
                    AgentRequest.ProcessRequest(AgentRequest.NewManager("Get-UsageReports", "List Visits", 1, "http://portal/team/Lists/Issues", db.ConnectionString))
                    AgentRequest.ProcessRequest(AgentRequest.NewManager("Get-UsageReports", "Site Hits Summary", 1, "http://portal/team", db.ConnectionString))
                    AgentRequest.ProcessRequest(AgentRequest.NewManager("Get-UsageReports", "Site Hits Summary - Monthly Usage", 1, "http://portal/team", db.ConnectionString))

                    Assert.Equal({"/team/Lists/Issues/AllItems.aspx|CORP\ann|View item", "/team/Lists/Issues/AllItems.aspx|CORP\bob|View item", "/team/Lists/Issues/DispForm.aspx?ID=1|CORP\ann|View properties", "/team/Lists/Issues/DispForm.aspx?ID=1|CORP\bob|View properties"}, db.Rows("ReportListVisits", "42", "Item_Visit_URL", "Visited_By", "Action"))
                    Assert.Equal({"http://portal/team|4|" & New Date(2026, 11, 3).ToString() & "|2"}, db.Rows("ReportSiteHitsSummary", "42", "Web_URL", "Total_Hits", "Recent_Day", "Recent_Day_Hits"))
                    Assert.Equal({"http://portal/team|4|1|3"}, db.Rows("ReportSiteHitsSummaryMonthlyUsage42", "42", "webURL", "totalHits", "October 2026", "November 2026"))
                    Assert.Equal({"http://portal/team|CORP\ann|" & New Date(2026, 11, 3).ToString(), "http://portal/team|CORP\bob|" & New Date(2026, 11, 3).ToString(), "http://portal/team|CORP\ann|" & New Date(2026, 11, 3).ToString(), "http://portal/team|CORP\bob|" & New Date(2026, 11, 3).ToString()}, db.Rows("ReportUserActivities", "42", "Url", "UserName", "VisitedOn"))
                    ' Ann and Bob visited the web; its owner and the system account, in no group, did not.
                    Assert.Equal({"http://portal/team|CORP\admin|", "http://portal/team|SHAREPOINT\system|"}, db.Rows("ReportInactiveUsers", "42", "Web_URL", "Login_Name", "Groups"))

                    ' List Hits of December, its log stored as the callback stores it for that request.
                    prop = New Pelvera.SPInsight.Core.Models.ReportProperties("List Hits", "http://portal/team/Shared Documents", 1, "CORP\admin") With {.DateRange = "Custom Date", .StartDate = #12/1/2026#, .EndDate = #12/31/2026#}
                    AgentRequest.OnOwnThread(Sub() Call New Pelvera.SPInsight.Common.CommonFunctions().ProcessIISLog(prop, 42, "", ""))
                    AgentRequest.ProcessRequest(AgentRequest.NewManager("Get-UsageReports", "List Hits", 1, "http://portal/team/Shared Documents", db.ConnectionString))
                    Assert.Equal({"http://portal/team/Shared Documents|Documents|1|1"}, db.Rows("ReportListHits", "42", "List_URL", "List_Name", "Total_Hits", "Last_Accessed_Date_Hits"))

                    ' User Visits on the whole web application (scope 2): the other site collection's visit too.
                    prop = New Pelvera.SPInsight.Core.Models.ReportProperties("User Visits", "http://portal/team", 1, "CORP\admin") With {.Scope = 2, .DateRange = "Custom Date", .StartDate = #10/1/2026#, .EndDate = #11/30/2026#}
                    AgentRequest.OnOwnThread(Sub() Call New Pelvera.SPInsight.Common.CommonFunctions().ProcessIISLog(prop, 42, "", ""))
                    AgentRequest.ProcessRequest(AgentRequest.NewManager("Get-AuditReports", "User Visits", 2, "http://portal/team", db.ConnectionString, "<ReportADUsers>CORP\ann</ReportADUsers><ReportADScope>ADSiteSearchScope</ReportADScope>"))
                    Assert.Contains("http://portal/sites/hr|CORP\ann|" & New Date(2026, 11, 4).ToString(), db.Rows("ReportUserActivities", "42", "Url", "UserName", "VisitedOn"))
                Finally
                    For i As Integer = 0 To files.Length - 1
                        If saved(i) Is Nothing Then File.Delete(files(i)) Else File.WriteAllText(files(i), saved(i))
                    Next
                    Directory.Delete(logs, True)
                End Try
            End Using
        End Sub

        <Fact>
        Public Sub AuditSettingsChangesStoresTheMaskChangesOfEachWeb()
            ' A mask change in the second site collection, read after the webs of the first.
            Using site As New SPSite("http://portal/sites/hr")
                site.Audit.WriteAuditEvent(SPAuditEventType.AuditMaskChange, "", "<NewAuditMask>16</NewAuditMask>")
            End Using

            Run("Get-AuditReports", "Audit Settings Changes", 3, "http://portal", "<DateRange>Today</DateRange>")

            Assert.Equal({"http://portal/sites/hr||""Editing items"""}, _db.Rows("ReportAuditSettingsChanges", "42", "Web_URL", "Old_Settings", "New_Settings"))
        End Sub

        <Fact>
        Public Sub InheritanceBrokenButNoChangesLeavesOutTheWebAndListThatGiveAMemberTheParentLacks()
            SPFarm.Local = FarmLoader.Load(Xml.Linq.XDocument.Parse(
                "<Farm><WebApplication Name='Portal' Url='http://portal'><Site Url='/' Title='Home' Owner='CORP\admin'><Permission Login='CORP\ann' Role='Read' /><Permission Login='CORP\carl' Role='Read' />" &
                "<Web Url='team' Title='Team'><List Title='Notes' Template='GenericList' /><List Title='Tasks' Template='Tasks' /></Web></Site></WebApplication></Farm>"))
            ' Team and its Notes stop inheriting; Team then gives Bob in place of Carl, so each holds as many assignments as its parent, one of them for a member the parent lacks.
            Using site As New SPSite("http://portal/team")
                Dim team As SPWeb = site.OpenWeb()
                team.BreakRoleInheritance(True)
                team.Lists("Notes").BreakRoleInheritance(True)
                team.RoleAssignments.RemoveById(team.EnsureUser("CORP\carl").ID)
                Dim bob As New SPRoleAssignment(team.EnsureUser("CORP\bob"))
                bob.RoleDefinitionBindings.Add(team.RoleDefinitions("Read"))
                team.RoleAssignments.Add(bob)
                ' Tasks stops inheriting now: it gives what Team gives.
                team.Lists("Tasks").BreakRoleInheritance(True)
            End Using

            Run("Get-SecurityReports", "Inheritance Broken but no changes to Permission", 2, "http://portal/team")

            Assert.Equal({"List|http://portal/team/Lists/Tasks|http://portal/team"}, _db.Rows("ReportSameAsParentPermissions", "42", "Type", "Url", "Parent_Url"))
        End Sub

        <Fact>
        Public Sub CheckedInItemsStoresTheUrlOfEachDocumentOfTheSiteCollectionAlsoWhenDeletedSince()
            ' Two check-ins in the library of the /sites/hr site collection, as SharePoint logs them:
            ' of a document still there and of one deleted since.
            Using site As New SPSite("http://portal/sites/hr")
                Dim request As SPFile = site.RootWeb.Lists("Forms").RootFolder.Files.Add("request.docx", New Byte(9) {})
                site.Audit.AddEntry(New SPAuditEntry With {.Event = SPAuditEventType.CheckIn, .ItemType = SPAuditItemType.Document, .ItemId = request.UniqueId, .DocLocation = "sites/hr/Forms/request.docx"})
                site.Audit.AddEntry(New SPAuditEntry With {.Event = SPAuditEventType.CheckIn, .ItemType = SPAuditItemType.Document, .ItemId = Guid.NewGuid(), .DocLocation = "sites/hr/Forms/leave.docx"})
            End Using

            Run("Get-AuditReports", "Audit Checked-In Items", 1, "http://portal/sites/hr/Forms", "<DateRange>Today</DateRange>")

            Assert.Equal({"http://portal/sites/hr/Forms/request.docx|request.docx", "http://portal/sites/hr/Forms/leave.docx|NA"}, _db.Rows("ReportAuditCheckedInItems", "42", "Item_URL", "Item_Name"))
        End Sub

        <Fact>
        Public Sub AuditVisitedAndRestoredItemsStoreTheUrlOfAFileOfASiteCollectionBelowTheRoot()
            ' A view and a restore of a file of /sites/hr, logged as SharePoint logs them: by server-relative location.
            Using site As New SPSite("http://portal/sites/hr")
                Dim file As SPFile = site.RootWeb.Lists("Forms").RootFolder.Files.Add("request.docx", New Byte(9) {})
                For Each kind As SPAuditEventType In {SPAuditEventType.View, SPAuditEventType.Undelete}
                    site.Audit.AddEntry(New SPAuditEntry With {.Event = kind, .ItemType = SPAuditItemType.Document, .ItemId = file.UniqueId, .DocLocation = "sites/hr/Forms/request.docx", .UserId = site.RootWeb.EnsureUser("CORP\ann").ID, .Occurred = New Date(2026, 6, 2, 9, 0, 0, DateTimeKind.Utc)})
                Next
            End Using

            Run("Get-AuditReports", "Audit Visited Items", 1, "http://portal/sites/hr/Forms", June)
            Run("Get-AuditReports", "Audit Restored Items", 1, "http://portal/sites/hr/Forms", June)

            Assert.Equal({"http://portal/sites/hr/Forms/request.docx|request.docx"}, _db.Rows("ReportAuditVisitedItems", "42", "Item_URL", "Item_Name"))
            Assert.Equal({"http://portal/sites/hr/Forms/request.docx|request.docx"}, _db.Rows("ReportAuditRestoredItems", "42", "Item_URL", "Item_Name"))
        End Sub

        <Fact>
        Public Sub AuditPermissionChangesStoresThePermissionsThatTheAdministratorGaveBefore()
            ' Ann, a user of the /sites/hr site, is given Read and then Contribute on its Forms library by the administrator.
            Using site As New SPSite("http://portal/sites/hr")
                Dim web As SPWeb = site.RootWeb
                Dim ann As New SPRoleAssignment(web.EnsureUser("CORP\ann"))
                ann.RoleDefinitionBindings.Add(web.RoleDefinitions("Read"))
                web.RoleAssignments.Add(ann)
                For Each grant As String In {"Read", "Contribute"}
                    site.Audit.AddEntry(New SPAuditEntry With {.Event = SPAuditEventType.SecRoleBindUpdate, .ItemType = SPAuditItemType.List, .ItemId = web.Lists("Forms").ID, .DocLocation = "sites/hr/Forms", .UserId = web.EnsureUser("CORP\admin").ID,
                        .Occurred = New Date(2026, 6, If(grant = "Read", 2, 3), 9, 0, 0, DateTimeKind.Utc), .EventData = "<roleid>" & web.RoleDefinitions(grant).Id & "</roleid><principalid>" & ann.Member.ID & "</principalid><operation>ensure added</operation>"})
                Next
            End Using

            Run("Get-AuditReports", "Audit Permission Changes", 1, "http://portal/sites/hr", June)

            Assert.Equal({"http://portal/sites/hr/Forms||Read", "http://portal/sites/hr/Forms|Read|Contribute"}, _db.Rows("ReportAuditPermissionChanges", "42", "Audit_URL", "Old_Permission", "Changes_in_Permission"))
        End Sub

        <Fact>
        Public Sub PageHitsStagesTheJobsUsageRowsAndStoresThePagesOfTheWeb()
            ' The runner (the core library's TaskRunnerCore) makes this table with this statement before it asks for usage.
            _db.Execute("Create table ReportListOfURL ([id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500))")
            _db.Execute("INSERT INTO ReportListOfURL ([URL], [AbsoluteUrl]) VALUES ('/team', 'http://portal/team')")
            _db.Execute("INSERT INTO ReportUsageHitsTables ([URL], [UserName], [TotalHits], [RecentDate], [RecentDayHits], [Last31DayHits], [GetMethodCount], [jobId]) VALUES ('/team/SitePages/Home.aspx', 'CORP\ann', 5, '2026-12-01', 2, 5, 5, 42)")
            _db.Execute("INSERT INTO ReportUsageHitsTables ([URL], [UserName], [TotalHits], [RecentDate], [RecentDayHits], [Last31DayHits], [GetMethodCount], [jobId]) VALUES ('/sites/hr/default.aspx', 'CORP\ann', 3, '2026-12-01', 1, 3, 3, 42)")

            Run("Get-UsageReports", "Page Hits", 1, "http://portal/team")

            Assert.Equal({"http://portal/team|/team/SitePages/Home.aspx|2|5"}, _db.Rows("ReportPageHits", "42", "Web_URL", "File_URL", "Recent_Day_Hits", "Total_Hits"))
        End Sub

        <Fact>
        Public Sub ListWorkflowStatusStoresTheWorkflowsOfTheFoldersAndFilesOfALibrary()
            ' A folder and a file of a library, each with a running workflow of the library's association; neither has tasks.
            SPFarm.Local = FarmLoader.Load(Xml.Linq.XDocument.Parse(
                "<Farm><WebApplication Name='Portal' Url='http://portal'><Site Url='/' Title='Home' Owner='CORP\admin'>" &
                "<List Title='Policies' Template='DocumentLibrary'><Folder Name='Drafts' /><File Name='leave.docx' />" &
                "<WorkflowAssociation Name='Approval'><Workflow Item='leave.docx' Status='InProgress' /></WorkflowAssociation></List>" &
                "</Site></WebApplication></Farm>"))
            Using site As New SPSite("http://portal")
                Dim policies As SPList = site.RootWeb.Lists("Policies")
                Dim drafts As SPListItem = policies.Folders(0)
                drafts.Workflows.Add(New Workflow.SPWorkflow(drafts, policies.WorkflowAssociations(0)) With {.AuthorUser = site.Owner})
                drafts("Approval") = CInt(Workflow.SPWorkflowStatus.InProgress)
            End Using

            Run("Get-UsageReports", "List Workflow Status", 1, "http://portal/Policies")

            Assert.Equal({"http://portal/Policies/Drafts|Drafts|In Progress", "http://portal/Policies/leave.docx|leave.docx|In Progress"}, _db.Rows("ReportListWorkflowStatus", "42", "Item_URL", "Item_Name", "Workflow_Status"))
        End Sub

        <Fact>
        Public Sub ManagedMetadataStoresEachTermOnceForAWebApplicationOfSeveralSiteCollections()
            Microsoft.SharePoint.Taxonomy.TermStoreCollection.AddToFarm("Managed Metadata Service").CreateGroup("Company").CreateTermSet("Departments").CreateTerm("Finance", 1033)

            ' Portal holds two site collections, each reaching the farm's term store.
            Run("Get-UsageReports", "Managed Metadata Collection", 1, "http://portal")

            Assert.Equal({"Portal|Company|Departments|Finance"}, _db.Rows("ReportManagedMetadataCollection", "42", "Web_Application", "Group", "Term_Set", "Term_Level1"))
        End Sub

        <Fact>
        Public Sub VersionHistoryStoresTheAttachmentsOfTheItem()
            Using site As New SPSite("http://portal/team")
                Dim issues As SPList = site.OpenWeb().Lists("Issues")
                issues.Fields("Attachments").ShowInVersionHistory = True
                Dim item As SPListItem = issues.Items.Add()
                item("Title") = "Printer jam"
                item.Attachments.Add("jam.png", New Byte(9) {})
                item.Update()
            End Using

            Run("Get-UsageReports", "Version History", 1, "http://portal/team/Lists/Issues")

            Assert.Equal({"Attachments|Yes - jam.png"}, _db.Rows("ReportVersionHistory", "42", "Changed_Field", "Changed_Value"))
        End Sub

        <Fact>
        Public Sub ListVisitsStoresTheViewOfAQueryThatBeginsWithTheFolderContentType()
            ' Two visits of the Issues list as IIS logs them: its view, whose query names the folder content type first, then an item.
            Dim view As Guid
            Using site As New SPSite("http://portal/team")
                view = site.OpenWeb().Lists("Issues").Views(0).ID
            End Using
            _db.Execute("INSERT INTO ReportIISLogEntries ([date], [time], [uristem], [uriQuery], [username], [jobId]) VALUES ('2026-06-02', '09:00:00', '/team/Lists/Issues/AllItems.aspx', 'FolderCTID=0x012001&View=%7b" & view.ToString() & "%7d', 'CORP\ann', 42)")
            _db.Execute("INSERT INTO ReportIISLogEntries ([date], [time], [uristem], [uriQuery], [username], [jobId]) VALUES ('2026-06-02', '09:05:00', '/team/Lists/Issues/DispForm.aspx', 'ID=1', 'CORP\ann', 42)")

            Run("Get-UsageReports", "List Visits", 1, "http://portal/team/Lists/Issues")

            Assert.Equal("http://portal/team/Lists/Issues/AllItems.aspx", _db.Rows("ReportListVisits", "42", "Item_URL").First())
            Assert.Equal("/team/Lists/Issues/DispForm.aspx?ID=1", _db.Rows("ReportListVisits", "42", "Item_Visit_URL").Last())
        End Sub

        <Fact>
        Public Sub NewlyAddedItemsNamesAnItemOfAListByItsTitle()
            Using site As New SPSite("http://portal/team")
                Dim item As SPListItem = site.OpenWeb().Lists("Issues").Items.Add()
                item("Title") = "Printer jam"
                item.Update()
            End Using

            Run("Get-AuditReports", "Newly Added Items", 1, "http://portal/team/Lists/Issues", "<DateRange>Today</DateRange>")

            Assert.Equal({"Printer jam"}, _db.Rows("ReportNewlyAddedItems", "42", "Item_Name"))
        End Sub

        <Fact>
        Public Sub NewlyAddedItemsOfAWebReadsTheNextPageOfChangesFromTheSameList()
            ' A full page of 1000 issues added (all but the first deleted since), then a task of the
            ' first issue's ID added in the web's other list.
            Using site As New SPSite("http://portal/team")
                Dim issues As SPList = site.OpenWeb().Lists("Issues")
                Dim kept As SPListItem = issues.Items.Add()
                kept("Title") = "Printer jam"
                kept.Update()
                For i As Integer = 1 To 999
                    Dim dropped As SPListItem = issues.Items.Add()
                    dropped.Update()
                    dropped.Delete()
                Next
                Dim task As SPListItem = site.OpenWeb().Lists("Tasks").Items.Add()
                task("Title") = "Call vendor"
                task.Update()
            End Using

            Using db As New ReportDatabase()
                AgentRequest.ProcessRequest(AgentRequest.NewManager("Get-AuditReports", "Newly Added Items", 2, "http://portal/team", db.ConnectionString, "<DateRange>Today</DateRange>"))

                Assert.Equal({"Call vendor", "Printer jam"}, db.Rows("ReportNewlyAddedItems", "42", "Item_Name"))
            End Using
        End Sub

        <Fact>
        Public Sub ListItemMetadataStoresTheValuesOfEachEarlierVersionOfAListItem()
            ' An item of a list, which has no file, saved twice under versioning.
            Using site As New SPSite("http://portal/team")
                Dim issues As SPList = site.OpenWeb().Lists("Issues")
                issues.EnableVersioning = True
                Dim item As SPListItem = issues.Items.Add()
                item("Title") = "Printer jam"
                item.Update()
                item.Update()
            End Using

            Run("Get-UsageReports", "List Item Metadata", 1, "http://portal/team/Lists/Issues")

            Assert.Equal({"Printer jam|2.0", "Printer jam|1.0"}, _db.Rows("ReportListItemMetadata42", "42", "Title", "Version"))
        End Sub
    End Class

    ''' <summary>
    ''' A request as the desktop sends it, in the agent's own request manager
    ''' (AgentCore.ReportRequestManager). The agent is a program, built beside the libraries in
    ''' bin/Debug, and keeps the manager Friend: it is loaded from there and reached by reflection.
    ''' </summary>
    Friend Module AgentRequest
        Private ReadOnly ManagerType As Type = LoadAgent().GetType("AgentCore.ReportRequestManager", True)

        Private Function LoadAgent() As Reflection.Assembly
            Dim root As String = AppDomain.CurrentDomain.BaseDirectory
            Do Until root Is Nothing OrElse File.Exists(Path.Combine(root, "SPInsight.sln"))
                root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
            Loop
            Dim agent As Reflection.Assembly = Reflection.Assembly.LoadFrom(Path.Combine(root, "bin", "Debug", "DockitSPMgrService.exe"))
            ' Tests begin behind the agent's licence check.
            agent.GetType("BririVan.Models.Product", True).GetField("IsEvalPeriodExpired").SetValue(Nothing, False)
            Return agent
        End Function

        Friend Function NewManager(job As String, reportName As String, scope As Integer, url As String, Optional connectionString As String = "", Optional more As String = "", Optional user As Integer = 1) As IReportManager
            ' The desktop (the core library) encrypts the connection string twice, with a fixed suffix between.
            Dim conString As String = Pelvera.SPInsight.Core.Models.Utility.Encrypt(Pelvera.SPInsight.Core.Models.Utility.Encrypt(connectionString) & "SPINSIGHT")
            Dim request As String = "<AgentMessage><Job Name='" & job & "' /><ReportName>" & reportName & "</ReportName><JobId>42</JobId><ReportScope>" & scope &
                "</ReportScope><Url>" & url & "</Url><ListTemplates>All</ListTemplates><User>" & user & "</User><ConString>" & conString & "</ConString>" & more & "</AgentMessage>"
            Dim arguments As Object() = {New MemoryStream(Text.Encoding.UTF8.GetBytes(request)), New SilentClient()}
            Return CType(Activator.CreateInstance(ManagerType, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, arguments, Nothing), IReportManager)
        End Function

        ''' <summary>What the broadcast service does with a request: on a thread of its own, parse it and run its collector.</summary>
        Friend Sub ProcessRequest(manager As IReportManager)
            OnOwnThread(Sub() ManagerType.GetMethod("ProcessRequest", Type.EmptyTypes).Invoke(manager, Nothing))
        End Sub

        ''' <summary>Runs the work on a new thread and waits for it (a test thread may carry a transaction that a WCF test's channel opened there under Mono).</summary>
        Friend Sub OnOwnThread(work As Action)
            Dim failure As Exception = Nothing
            Dim worker As New Threading.Thread(
                Sub()
                    Try
                        work()
                    Catch ex As Exception
                        failure = ex
                    End Try
                End Sub)
            worker.Start()
            worker.Join()
            If failure IsNot Nothing Then Throw failure
        End Sub

        ''' <summary>Only the parse: the manager's settings are read from the request, nothing is run.</summary>
        Friend Sub ParseRequest(manager As IReportManager)
            ManagerType.GetNestedType("RequestParser", Reflection.BindingFlags.NonPublic).GetMethod("Parse", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {manager})
        End Sub

        ''' <summary>The desktop's end of the exchange; the tests read the database instead.</summary>
        Private NotInheritable Class SilentClient
            Implements Pelvera.SPInsight.Core.Communication.IBroadcastServiceCallback

            Public Sub OnNotificationSend(data As Stream) Implements Pelvera.SPInsight.Core.Communication.IBroadcastServiceCallback.OnNotificationSend
            End Sub

            Public Sub OnActivityLog(data As Stream) Implements Pelvera.SPInsight.Core.Communication.IBroadcastServiceCallback.OnActivityLog
                data.Dispose()
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class
    End Module
End Namespace
