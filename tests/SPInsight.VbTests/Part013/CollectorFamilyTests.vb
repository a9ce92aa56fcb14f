Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Reporting

Namespace Part013
    ''' <summary>
    ''' One collector of each report family, run as the agent runs it (through
    ''' ReportScopeExecutor) on a small farm, checking the rows it stored for the job.
    ''' </summary>
    <Collection("SharePoint farm")>
    Public Class CollectorFamilyTests
        Private ReadOnly _db As ReportDatabase

        Public Sub New(db As ReportDatabase)
            _db = db
            SPFarm.Local = ExecutorWalkTests.TwoWebApplicationFarm()
        End Sub

        Private Function Manager(url As String, scope As Integer, reportName As String) As TestReportManager
            Return New TestReportManager With {.Url = url, .Scope = scope, .ReportName = reportName, .ConnectionString = _db.ConnectionString, .JobID = "42"}
        End Function

        <Fact>
        Public Sub SiteSettingsStoresOneRowPerWebOfTheTree()
            _db.CreateReportTable("ReportSiteSettings", "Web_URL", "Web_Title", "Description", "Time_Zone", "Theme", "Template", "Quick_Launch_Enabled", "Tree_View_Enabled", "RSS_Enabled", "Master_Page_Reference_Enabled", "Master_Page_URL")
            Dim job = Manager("http://portal/team", 2, "Site Settings")

            Call New ReportScopeExecutor(job).Execute(New SiteSettingsDataCollector(job))

            Assert.Equal({"http://portal/team|Team|STS", "http://portal/team/sub|Sub|STS"}, _db.Rows("ReportSiteSettings", "42", "Web_URL", "Web_Title", "Template"))
        End Sub

        <Fact>
        Public Sub AuditCheckedInItemsStoresTheCheckInOfTheList()
            _db.CreateReportTable("ReportAuditCheckedInItems", "Item_URL", "Item_Type", "Item_Name", "Occurred", "Performed_By")
            Using site As New SPSite("http://portal")
                Dim docs As SPList = site.RootWeb.Lists("Docs")
                docs.Audit.AuditFlags = SPAuditMaskType.CheckIn
                Dim file As SPFile = docs.RootFolder.Files("plan.docx")
                file.CheckOut()
                file.CheckIn("reviewed")
            End Using
            Dim job = Manager("http://portal/Docs", 1, "Audit Checked-In Items")

            Call New ReportScopeExecutor(job).Execute(New AuditCheckedInItemsDataCollector(job))

            Assert.Equal({"http://portal/Docs/plan.docx|Document|plan.docx"}, _db.Rows("ReportAuditCheckedInItems", "42", "Item_URL", "Item_Type", "Item_Name"))
        End Sub


        <Fact>
        Public Sub SitePermissionsStoresTheGroupMembersAndUsersOfTheWeb()
            _db.CreateReportTable("ReportSitePermissions", "Web_URL", "Web_Title", "Unique", "Unique_Ancestor", "Groups_Or_Users", "Account_Type", "Display_Name", "Description", "Group_Owner", "Permission_Levels", "Members")
            Using site As New SPSite("http://portal")
                Dim direct As New SPRoleAssignment(site.RootWeb.EnsureUser("CORP\ann"))
                direct.RoleDefinitionBindings.Add(site.RootWeb.RoleDefinitions("Read"))
                site.RootWeb.RoleAssignments.Add(direct)
            End Using
            Dim job = Manager("http://portal", 1, "Site Permissions")

            Call New ReportScopeExecutor(job).Execute(New SitePermissionsDataCollector(job))

            Assert.Equal({"http://portal|True|Team Members|SharePoint group|Contribute|Ann", "http://portal|True|CORP\ann|User|Read|"}, _db.Rows("ReportSitePermissions", "42", "Web_URL", "Unique", "Groups_Or_Users", "Account_Type", "Permission_Levels", "Members"))
        End Sub

        <Fact>
        Public Sub SiteInventoryStoresEachWebOfTheWebApplication()
            _db.CreateReportTable("ReportSiteInventory", "SiteTitle", "SiteURL", "Description", "CreatedDate", "ModifiedDate", "Numberofcolumns", "Numberofsubwebs", "Numberoflists", "Numberofgroups", "NumberofContenttypes", "PermissionType", "PermissionLevels", "GroupsOrUsers", "DisplayName")
            Dim job = Manager("http://portal", 3, "Site Inventory")

            Call New ReportScopeExecutor(job).Execute(New SiteInventoryDataCollector(job))

            Assert.Equal({"http://portal|1|2|Unique|Contribute|Team Members", "http://portal/team|1|2|Inherited|Contribute|Team Members", "http://portal/team/sub|0|1|Unique|Read|bob"}, _db.Rows("ReportSiteInventory", "42", "SiteURL", "Numberofsubwebs", "Numberoflists", "PermissionType", "PermissionLevels", "GroupsOrUsers"))
        End Sub

        <Fact>
        Public Sub ManagedPathsStoresThePathsOfEveryWebApplication()
            _db.CreateReportTable("ReportManagedPaths", "Web_Application", "Number_of_Managed_Paths", "Managed_Path_Name", "Managed_Path_Type")
            Dim job = Manager("http://portal", 1, "Managed Paths")

            Call New ReportScopeExecutor(job).Execute(New ManagedPathsDataCollector(job))

            Assert.Equal({"Portal|2|/|Explicit", "Portal|2|/sites|WildcardInclusion", "MySites|2|/|Explicit", "MySites|2|/sites|WildcardInclusion", "Central Administration|2|/|Explicit", "Central Administration|2|/sites|WildcardInclusion"}, _db.Rows("ReportManagedPaths", "42", "Web_Application", "Number_of_Managed_Paths", "Managed_Path_Name", "Managed_Path_Type"))
        End Sub
        <Fact>
        Public Sub ListActivityStoresTheLastChangeOfTheList()
            _db.CreateReportTable("ReportListActivity", "List_URL", "List_Name", "First_Activity_Item_Name", "First_Activity_Item_URL", "First_Activity_Date", "First_Activity_UserName", "First_Activity_Transaction", "Last_Activity_Item_URL", "Last_Activity_Item_Name", "Last_Activity_Date", "Last_Activity_UserName", "Last_Activity_Transaction")
            Dim job = Manager("http://portal/team/Lists/Issues", 1, "List Activity")
            job.StartDate = Date.Now
            Threading.Thread.Sleep(20)
            Using site As New SPSite("http://portal/team")
                Dim item As SPListItem = site.OpenWeb().Lists("Issues").Items.Add()
                item("Title") = "Printer jam"
                item.Update()
            End Using

            Call New ReportScopeExecutor(job).Execute(New ListActivityDataCollector(job))

            Assert.Equal({"http://portal/team/Lists/Issues|Issues|1_.000"}, _db.Rows("ReportListActivity", "42", "List_URL", "List_Name", "Last_Activity_Item_Name"))
        End Sub

        <Fact>
        Public Sub DeletedUsersInADStoresWhereTheDeletedUserHasAccess()
            _db.CreateReportTable("ReportDeletedUsersInAD", "Login_Name", "Display_Name", "EMail", "Job_Title", "Permissions_Count")
            _db.Execute("CREATE TABLE ReportDeletedSiteDetails ([Id] int IDENTITY(1,1) PRIMARY KEY, [URL] nvarchar(max), [Title] nvarchar(max), [Type] nvarchar(max), [Permission_Inherited_From] nvarchar(max), [Permission_Levels] nvarchar(max), [Login_Name] nvarchar(max), [jobId] int)")
            _db.Execute("INSERT INTO ReportDeletedUsersInAD ([jobId], [Login_Name], [Display_Name]) VALUES (42, 'CORP\ann', 'Ann')")
            Dim job = Manager("http://portal", 1, "Deleted Users in AD")
            job.ADScope.Add("ADSiteSearchScope")

            Call New ReportScopeExecutor(job).Execute(New DeletedUsersInADDataCollector(job))

            Assert.Equal({"http://portal|Site|Contribute|CORP\ann"}, _db.Rows("ReportDeletedSiteDetails", "42", "URL", "Type", "Permission_Levels", "Login_Name"))
            Assert.Equal({"CORP\ann|1 object"}, _db.Rows("ReportDeletedUsersInAD", "42", "Login_Name", "Permissions_Count"))
        End Sub

        <Fact>
        Public Sub SearchCrawledPropertiesStoresEachPropertyOfTheSearchApplication()
            _db.Execute("CREATE TABLE ReportSearchApplicationCrawledProperties ([id] int IDENTITY(1,1) PRIMARY KEY, [jobId] int, [ServiceName] nvarchar(max), [CategoryName] nvarchar(max), [PropertyName] nvarchar(max), [Type] nvarchar(max), [IncludedInIndex] nvarchar(max), [MappedProperties] nvarchar(max))")
            Dim app As New Microsoft.Office.Server.Search.Administration.SearchServiceApplication("Search Service Application")
            Microsoft.Office.Server.Search.Administration.SearchService.Service.SearchApplications.Add(app)
            Dim category = New Microsoft.Office.Server.Search.Administration.Schema(app).AllCategories.Create("SharePoint", Guid.NewGuid())
            category.CreateCrawledProperty("ows_Title", False, category.Propset, 31)
            Dim job = Manager("http://portal", 1, "Search Application Crawled Properties")

            Call New ReportScopeExecutor(job).Execute(New SearchApplicationCrawledPropertiesDataCollector(job))

            Assert.Equal({"Search Service Application|SharePoint|ows_Title|Text|False"}, _db.Rows("ReportSearchApplicationCrawledProperties", "42", "ServiceName", "CategoryName", "PropertyName", "Type", "IncludedInIndex"))
        End Sub

        <Fact>
        Public Sub ManagedMetadataStoresTheTermsOfEveryTermSet()
            _db.CreateReportTable("ReportManagedMetadataCollection", "Web_Application", "Available_Service_Applications", "Group", "Term_Set", "Term_Level1", "Term_Level2")
            Dim store = Microsoft.SharePoint.Taxonomy.TermStoreCollection.AddToFarm("Managed Metadata Service")
            Dim departments = store.CreateGroup("Company").CreateTermSet("Departments")
            departments.CreateTerm("Finance", 1033).CreateTerm("Payroll", 1033)
            Dim job = Manager("http://portal", 1, "Managed Metadata Collection")

            Call New ReportScopeExecutor(job).Execute(New ManagedMetadataCollectionDataCollector(job))

            Assert.Equal({"Portal|Managed Metadata Service|Company|Departments|Finance|", "Portal|Managed Metadata Service|Company|Departments|Finance|Payroll", "Portal|Managed Metadata Service|Company|Departments|Finance|", "Portal|Managed Metadata Service|Company|Departments|Finance|Payroll"}, _db.Rows("ReportManagedMetadataCollection", "42", "Web_Application", "Available_Service_Applications", "Group", "Term_Set", "Term_Level1", "Term_Level2"))
        End Sub

        <Fact>
        Public Sub WebPartsStoresTheWebPartsOfTheGallery()
            _db.CreateReportTable("ReportConfigWebParts", "Web_URL", "Web_Title", "Web_Part_Title", "Web_Part_Name", "Parent_Folder", "Author", "Created_Date", "Last_Modified_By", "Last_Modified_Date", "Size")
            Using site As New SPSite("http://portal")
                Dim gallery As SPList = site.RootWeb.Lists.Add("Web Part Gallery", "", "_catalogs/wp", SPListTemplateType.WebPartCatalog)
                gallery.RootFolder.Files.Add("ContentEditor.webpart", New Byte(2047) {})
            End Using
            Dim job = Manager("http://portal", 1, "Web Parts")

            Call New ReportScopeExecutor(job).Execute(New WebPartsDataCollector(job))

            Assert.Equal({"http://portal|ContentEditor.webpart|_catalogs/wp|2"}, _db.Rows("ReportConfigWebParts", "42", "Web_URL", "Web_Part_Name", "Parent_Folder", "Size"))
        End Sub

        <Fact>
        Public Sub PageHitsStagesTheJobsUsageRowsAndStoresThePagesOfTheWeb()
            _db.Execute("CREATE TABLE ReportUsageHitsTables ([Id] int, [URL] nvarchar(max), [UserName] nvarchar(max), [TotalHits] int, [RecentDate] datetime, [RecentDayHits] int, [Last31DayHits] int, [GetMethodCount] int, [jobId] int)")
            _db.Execute("CREATE TABLE ReportListOfURL ([id] int, [URL] nvarchar(max), [AbsoluteUrl] nvarchar(max))")
            _db.CreateReportTable("ReportPageHits", "Web_URL", "Web_Title", "File_URL", "Recent_Day", "Recent_Day_Hits", "Total_Hits")
            _db.Execute("INSERT INTO ReportListOfURL ([id], [URL], [AbsoluteUrl]) VALUES (1, '/team', 'http://portal/team')")
            _db.Execute("INSERT INTO ReportUsageHitsTables VALUES (1, '/team/SitePages/Home.aspx', 'CORP\ann', 5, '2026-12-01', 2, 5, 5, 42)")
            _db.Execute("INSERT INTO ReportUsageHitsTables VALUES (2, '/sites/hr/default.aspx', 'CORP\ann', 3, '2026-12-01', 1, 3, 3, 42)")
            Dim job = Manager("http://portal/team", 1, "Page Hits")

            Dim executor As New ReportScopeExecutor(job)
            executor.Execute(New PageHitsDataCollector(job, executor.ListOfUrlToCalculateData))

            Assert.Equal({"http://portal/team|/team/SitePages/Home.aspx|2|5"}, _db.Rows("ReportPageHits", "42", "Web_URL", "File_URL", "Recent_Day_Hits", "Total_Hits"))
        End Sub
    End Class
End Namespace
