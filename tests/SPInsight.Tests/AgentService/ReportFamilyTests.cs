extern alias agent;
using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Xml.Linq;
using agent::BririVan.Models;
using Microsoft.SharePoint.Administration;
using Pelvera.SPInsight.Core.Models.DataModels;
using Xunit;

namespace SPInsight.Tests.AgentService
{
    /// <summary>
    /// The report families: the agent decrypts the connection string of the request and hands the
    /// report to the Reporting library's collector, which stores its rows in the report database (the SQL Server
    /// stand-in on 127.0.0.1, port SQLSTANDIN_PORT or 14330, started here when nothing listens).
    /// </summary>
    [Collection("Agent service farm")]
    public class ReportFamilyTests : IClassFixture<ReportFamilyTests.ReportDatabase>
    {
        private readonly string connectionString;
        private readonly string farm;

        /// <summary>The report database, created once for the class as the desktop creates it: through the core library's EF context.</summary>
        public sealed class ReportDatabase : IDisposable
        {
            private readonly Process server;
            internal readonly string ConnectionString;

            public ReportDatabase()
            {
                string port = Environment.GetEnvironmentVariable("SQLSTANDIN_PORT") ?? "14330";
                ConnectionString = "Data Source=127.0.0.1," + port + ";Initial Catalog=Agent005_" + Guid.NewGuid().ToString("N").Substring(0, 8) + ";User ID=sa;Password=StandIn1;Pooling=false";
                if (!Listening(int.Parse(port)))
                {
                    string root = AppDomain.CurrentDomain.BaseDirectory;
                    while (root != null && !File.Exists(Path.Combine(root, "SPInsight.sln"))) root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar));
                    string dll = Path.Combine(root, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll");
                    string data = Path.Combine(Path.GetTempPath(), "sqlstandin005_" + Guid.NewGuid().ToString("N"));
                    server = Process.Start(new ProcessStartInfo("dotnet", "\"" + dll + "\" --port " + port + " --data \"" + data + "\"") { UseShellExecute = false, RedirectStandardOutput = true });
                    for (int i = 0; i < 100 && !Listening(int.Parse(port)); i++) System.Threading.Thread.Sleep(200);
                }
                // The farm's content databases live on the same server (the SharePoint stand-in writes them when a farm loads).
                Environment.SetEnvironmentVariable("SPSTUB_CONTENT_SQL", "Data Source=127.0.0.1," + port + ";User ID=sa;Password=StandIn1;Pooling=false");
                using (SharePointContext context = new SharePointContext(ConnectionString))
                {
                    context.Database.Initialize(false);
                }
            }

            public void Dispose()
            {
                Environment.SetEnvironmentVariable("SPSTUB_CONTENT_SQL", null);
                if (server != null && !server.HasExited) server.Kill();
            }
        }

        public ReportFamilyTests(ReportDatabase database)
        {
            connectionString = database.ConnectionString;
            farm = AgentJobTests.FarmXml.Replace("<File Name='Budget.xlsx'", "<Field Name='Department' /><File Name='Budget.xlsx'")
                .Replace("<Server Name='SP01' Role='SingleServerFarm' />", "<Server Name='SP01' Role='SingleServerFarm' /><FeatureDefinition Id='3c577815-7658-4d4f-a347-cfbb370700a7' Name='SpellChecking' Scope='Farm' /><Feature Id='3c577815-7658-4d4f-a347-cfbb370700a7' />")
                .Replace("<ContentDatabase Name='WSS_Content' Server='SQL01' />", "<ContentDatabase Name='WSS_Content' Server='SQL01' /><BlockedFileExtension Name='exe' />")
                .Replace("<Web Url='hr'", "<Group Name='Intranet Members' Role='Contribute'><Member Login='CONTOSO\\jane' /></Group>" +
                    "<AuditEntry Event='View' User='CONTOSO\\jane' ItemType='Document' DocLocation='Shared Documents/Budget.xlsx' Occurred='2026-06-02T08:30:00Z' />" +
                    "<List Title='Docs' Template='DocumentLibrary'><File Name='plan.docx' Size='2048' /></List>" +
                    "<List Title='Site Pages' Template='WebPageLibrary' Url='SitePages'><File Name='Home.aspx' Size='2048'><WebPart Title='Welcome' Size='1024' /></File><File Name='About.aspx' Size='1024' /></List>" +
                    "<List Title='Web Part Gallery' Template='WebPartCatalog' Url='_catalogs/wp'><File Name='Welcome.webpart' Size='2048' Title='Welcome' /></List><Web Url='hr'");
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(farm));
            Product.IsEvalPeriodExpired = false;
        }

        [Fact]
        public void PolicyReport_stores_the_blocked_file_types_of_each_web_application()
        {
            // The desktop side (the core library) encrypts the connection string twice, with a fixed suffix between.
            string conString = ClientKey(connectionString);

            AgentJobTests.Run("<AgentMessage><Job Name='Get-PolicyReports' /><ReportName>Blocked File Types</ReportName><JobId>21</JobId>" +
                "<ReportScope>1</ReportScope><Url>http://intranet</Url><User>1</User><ConString>" + conString + "</ConString></AgentMessage>");

            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand("SELECT WebApplication FROM ReportBlockedFileTypes WHERE JobId = @jobId AND BlockedFileTypes = @type", connection))
            {
                command.Parameters.AddWithValue("@jobId", "21");
                command.Parameters.AddWithValue("@type", "exe");
                connection.Open();
                Assert.Equal("Intranet", command.ExecuteScalar());
            }
        }

        [Fact]
        public void DetectTopSiteUsers_fills_in_the_name_and_mail_of_each_stored_user()
        {
            Execute(connectionString, "INSERT INTO TopUsersAndSites (jobID, UserName, Hits) VALUES (22, 'CONTOSO\\jane', 1)");
            string conString = ClientKey(connectionString);

            AgentJobTests.Run("<AgentMessage><Job Name='DetectTopSiteUsers' /><JobId>22</JobId><Url>http://intranet</Url><ConString>" + conString + "</ConString></AgentMessage>");

            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand("SELECT DisplayName + '|' + EMailId FROM TopUsersAndSites WHERE jobID = 22", connection))
            {
                connection.Open();
                Assert.Equal("Jane Doe|jane@contoso.com", command.ExecuteScalar());
            }
        }

        [Fact]
        public void ConfigurationReport_stores_the_settings_of_the_web()
        {
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(farm.Replace("<CentralAdministration ", "<ExternalResource Name='Wiki' Url='http://wiki'><AlternateUrl Url='https://wiki.contoso.com' Zone='Internet' /></ExternalResource><CentralAdministration ")
                .Replace("<ContentDatabase Name='WSS_Content'", "<Mail OutboundServer='smtp.contoso.com' From='sp@contoso.com' ReplyTo='help@contoso.com' /><ContentDatabase Name='WSS_Content'")));
            RunReport("Get-ConfigurationReports", "Site Settings", 1, "http://intranet");
            RunReport("Get-ConfigurationReports", "Alternate Access Mappings - External Resource", 1, "http://intranet");
            RunReport("Get-ConfigurationReports", "Web Application E-Mail Settings", 1, "http://intranet");

            Assert.Equal(new[] { "http://intranet|Intranet Home" }, Rows("ReportSiteSettings", "Web_URL", "Web_Title"));
            Assert.Equal(new[] { "Wiki|http://wiki/|Default", "Wiki|https://wiki.contoso.com/|Internet" }, Rows("ReportAlternateAccessMappingsExternalResource", "Web_Application", "Internal_URL", "URL_Zone"));
            Assert.Equal("Intranet|sp@contoso.com|help@contoso.com|smtp.contoso.com", Rows("ReportWebApplicationEmailSettings", "Web_Application", "From_Address", "Reply_To_Address", "Outbound_SMTP_Server")[0]);
        }

        [Fact]
        public void ConfigurationReport_stores_the_workflows_running_on_each_web()
        {
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(farm.Replace("<Web Url='hr' Title='Human Resources' Template='STS#0' />", "<Web Url='hr' Title='Human Resources' Template='STS#0'>" +
                "<WorkflowAssociation Name='Site Review'><Workflow Initiator='CONTOSO\\jane' Started='2026-06-04T09:00:00' LastRun='2026-06-05T10:30:00'><Task Title='Review the site' AssignedTo='CONTOSO\\jane' DueDate='2026-06-12T17:00:00' Status='Not Started' /></Workflow><Workflow Initiator='CONTOSO\\jane' State='Completed' /></WorkflowAssociation><List Title='Minutes' Template='DocumentLibrary'><Folder Name='June' Created='2026-06-01T09:00:00' Modified='2026-06-02T09:00:00' /></List></Web>")));

            RunReport("Get-ConfigurationReports", "Site Workflows", 2, "http://intranet");
            RunReport("Get-ConfigurationReports", "Site Collection Workflow Templates", 1, "http://intranet");

            Assert.Equal(new[] { "http://intranet/hr|Site Review|CONTOSO\\jane|Running|Review the site|CONTOSO\\jane|Not Started", "http://intranet/hr|Site Review|CONTOSO\\jane|Completed|||" },
                Rows("ReportSiteWorkflows", "Web_URL", "Workflow_Name", "Initiator", "Workflow_Status", "Task_Title", "Task_Assigned_To", "Task_Status"));
            Assert.Equal(new[] { "Intranet|http://intranet|Site Review|1|1" }, Rows("ReportSiteCollectionWorkflowTemplates", "Web_Application", "Site_URL", "Workflow_Template_Name", "Associations", "In_Progress"));
            // The web's last item change is its workflow's task, modified when the workflow last ran, after its folder (a job of its own).
            AgentJobTests.Run("<AgentMessage><Job Name='Get-UsageReports' /><ReportName>Site Summary</ReportName><JobId>43</JobId><ReportScope>1</ReportScope><Url>http://intranet/hr</Url><User>1</User><ConString>" + ClientKey(connectionString) + "</ConString></AgentMessage>");
            Assert.Equal(new[] { "06/05/2026 10:30:00" }, Query("SELECT last_Item_Modified_Date FROM ReportSiteSummary WHERE jobID = 43"));
        }

        [Fact]
        public void SiteCollectionSummary_follows_the_farm_files_security_change_users_and_groups()
        {
            // Jane is the root web's one user (a list workflow's author, by default the owner, adds none); Intranet Members its one group.
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(farm.Replace("Owner='CONTOSO\\spadmin'>", "Owner='CONTOSO\\spadmin' LastSecurityModifiedDate='2026-05-15T09:00:00'><Permission Login='CONTOSO\\jane' Role='Read' />")
                .Replace("<File Name='Budget.xlsx' Size='8192' />", "<File Name='Budget.xlsx' Size='8192' /><WorkflowAssociation Name='Approval' />")));
            AgentJobTests.Run("<AgentMessage><Job Name='Get-UsageReports' /><ReportName>Site Collection Summary</ReportName><JobId>44</JobId><ReportScope>1</ReportScope><Url>http://intranet</Url><User>1</User><ConString>" + ClientKey(connectionString) + "</ConString></AgentMessage>");

            Assert.Equal(new[] { "05/15/2026 09:00:00" }, Query("SELECT last_Security_Modified_Date FROM ReportSiteCollectionSummary WHERE jobId = 44"));
            Assert.Equal(new[] { "1" }, Query("SELECT number_Of_Users FROM ReportSiteCollectionSummary WHERE jobId = 44"));
            Assert.Equal(new[] { "1" }, Query("SELECT number_Of_Groups FROM ReportSiteCollectionSummary WHERE jobId = 44"));
        }

        [Fact]
        public void AuditReport_stores_the_features_activated_on_the_farm()
        {
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(farm.Replace("<CentralAdministration ", "<FeatureDefinition Id='893627d9-b5ef-482d-a3bf-2a605175ac36' Name='OfficeWebApps' Scope='WebApplication' /><CentralAdministration ")
                .Replace("ApplicationPool='IntranetPool'>", "ApplicationPool='IntranetPool' RightsMask='ViewListItems, OpenItems'><Feature Id='893627d9-b5ef-482d-a3bf-2a605175ac36' />")
                .Replace("Owner='CONTOSO\\spadmin'>", "Owner='CONTOSO\\spadmin' TrimAuditLog='true'><SandboxedSolution Name='timesheet.wsp' Status='Activated' />" +
                    "<AuditEntry Event='EventsDeleted' User='CONTOSO\\spadmin' ItemType='Site' DocLocation='' Occurred='2026-06-03T00:00:00Z' EventData='&lt;DeleteEntriesInfo&gt;&lt;Rows&gt;4&lt;/Rows&gt;&lt;EndDate&gt;2026-05-01T00:00:00Z&lt;/EndDate&gt;&lt;/DeleteEntriesInfo&gt;' />")
                .Replace("<File Name='Budget.xlsx' Size='8192' />", "<File Name='Budget.xlsx' Size='8192' Author='CONTOSO\\john'><CheckOut User='CONTOSO\\jane' Date='2026-06-10T09:00:00Z' /></File>")));
            RunReport("Get-AuditReports", "Farm Features", 1, "http://intranet");
            RunReport("Get-AuditReports", "Web Application Features", 1, "http://intranet");
            RunReport("Get-AuditReports", "Web Application User Permissions", 1, "http://intranet");
            RunReport("Get-AuditReports", "Sandboxed Solutions", 1, "http://intranet");
            RunReport("Get-AuditReports", "Audit Log Trimming", 1, "http://intranet", "<DateRange>Custom Date</DateRange><StartDate>2026-06-01</StartDate><EndDate>2026-06-30</EndDate>");
            RunReport("Get-AuditReports", "Checked Out Documents (Library Only)", 1, "http://intranet/Shared Documents");

            Assert.Equal(new[] { "SpellChecking|False|1.0" }, Rows("ReportFarmFeatures", "feature_Name", "hidden", "version"));
            Assert.Equal(new[] { "Intranet|OfficeWebApps" }, Rows("ReportWebApplicationFeatures", "Web_Application", "Feature_Name"));
            Assert.Equal("Intranet|ViewListItems, OpenItems", Rows("ReportWebApplicationUserPermissions", "Web_Application", "User_Permissions")[0]);
            Assert.Equal(new[] { "Intranet|http://intranet|timesheet.wsp|Activated" }, Rows("ReportSandboxedSolutions", "Web_Application", "Site_Collection_URL", "Solution_Name", "Solution_Status"));
            Assert.Equal(new[] { "http://intranet|4|spadmin" }, Rows("ReportAuditLogTrimming", "Web_URL", "Number_of_Rows_Deleted", "Performed_By"));
            Assert.Equal(new[] { "http://intranet/Shared Documents/Budget.xlsx|CONTOSO\\john|CONTOSO\\jane|Online" }, Rows("ReportCheckedOutDocumentsLibraryOnly", "Item_URL", "Created_By", "Checked_Out_By", "Check_Out_Status"));
        }

        [Fact]
        public void SecurityReport_stores_the_groups_of_the_web()
        {
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(farm.Replace("<File Name='Budget.xlsx' Size='8192' />", "<File Name='Budget.xlsx' Size='8192'><Permission Login='CONTOSO\\john' Role='Read' /></File>")
                .Replace("<Web Url='hr'", "<User Login='CONTOSO\\john' Name='John Smith' JobTitle='Analyst' /><Permission Login='CONTOSO\\john' Role='Limited Access' /><Web Url='hr'")
                .Replace("Title='Human Resources' Template='STS#0' />", "Title='Human Resources' Template='STS#0'><List Title='Minutes' Template='DocumentLibrary'><File Name='june.docx' Size='512' /></List></Web>")));
            RunReport("Get-SecurityReports", "Site Permissions", 1, "http://intranet");
            RunReport("Get-SecurityReports", "Effective Permissions of Users", 1, "http://intranet", "<ReportADScope>ADSiteSearchScope</ReportADScope><ReportADUsers>All users/groups in the site collection</ReportADUsers>");
            RunReport("Get-SecurityReports", "Limited Access Permissions", 1, "http://intranet/Shared Documents");
            RunReport("Get-SecurityReports", "List Items with Unique Permissions", 1, "http://intranet/Shared Documents");
            // Jane's own assignment on june.docx binds no permission level.
            using (Microsoft.SharePoint.SPSite site = new Microsoft.SharePoint.SPSite("http://intranet/hr"))
            {
                Microsoft.SharePoint.SPListItem june = site.OpenWeb().Lists["Minutes"].Items[0];
                june.BreakRoleInheritance(true);
                june.RoleAssignments.Add(site.OpenWeb().EnsureUser("CONTOSO\\jane"));
            }
            RunReport("Get-SecurityReports", "Effective Permissions of List Items", 1, "http://intranet/hr/Minutes", "<ReportADUsers>All users/groups in the site collection</ReportADUsers>");
            RunReport("Get-SecurityReports", "Site Security", 2, "http://intranet");
            RunReport("Get-SecurityReports", "Site Group Settings", 2, "http://intranet");

            Assert.Contains("http://intranet|Intranet Members|Contribute|Jane Doe", Rows("ReportSitePermissions", "Web_URL", "Groups_Or_Users", "Permission_Levels", "Members"));
            string[] users = Rows("ReportEffectivePermissionsOfUsers", "UserOrGroup", "URL", "PermissionInheritedFrom", "permissionLevels");
            Assert.Contains("CONTOSO\\jane|http://intranet|Intranet Members|Contribute", users);
            Assert.Contains("CONTOSO\\john|http://intranet|Given directly|Limited Access", users);
            Assert.Equal(new[] { "CONTOSO\\john|John Smith|User|Analyst|1 object" }, Rows("ReportLimitedAccessPermissions", "Login_Name", "Display_Name", "Account_Type", "Job_Title", "Permissions_Count"));
            Assert.Contains("http://intranet/Shared Documents/Budget.xlsx|CONTOSO\\john|Limited Access, Read", Rows("ReportListItemsWithUniquePermissions", "Item_URL", "Group_Or_Users", "Permission_Levels"));
            string[] items = Rows("ReportEffectivePermissionsOfListItems", "Web_URL", "Item_URL", "User_Or_Group", "Display_Name", "Permission_Levels");
            Assert.Contains("http://intranet/hr|Minutes/june.docx|CONTOSO\\jane|Jane Doe|Contribute", items);
            Assert.Contains("http://intranet/hr|Minutes/june.docx|CONTOSO\\jane|Jane Doe|", items);
            // The root web has its own permissions; hr inherits them.
            Assert.Equal(new[] { "http://intranet|False", "http://intranet/hr|True" }, Rows("ReportSiteSecurity", "Web_URL", "Inherits_Role_Assignments"));
            Assert.Equal(new[] { "http://intranet|Intranet Members|False", "http://intranet/hr|Intranet Members|True" }, Rows("ReportSiteGroupSettings", "Web_URL", "Group_Name", "Inherit_Permissions"));
        }

        [Fact]
        public void MigrationPlanning_stores_each_web_of_the_web_application()
        {
            RunReport("Get-MigrationPlanning", "Site Inventory", 3, "http://intranet");

            string[] webs = Rows("ReportSiteInventory", "SiteURL", "Numberofsubwebs");
            Assert.Contains("http://intranet|1", webs);
            Assert.Contains("http://intranet/hr|0", webs);
        }

        [Fact]
        public void UsageReport_stores_the_terms_of_the_term_sets()
        {
            Microsoft.SharePoint.Taxonomy.TermStoreCollection.AddToFarm("Managed Metadata Service").CreateGroup("Company").CreateTermSet("Departments").CreateTerm("Finance", 1033);

            RunReport("Get-UsageReports", "Managed Metadata Collection", 1, "http://intranet");

            Assert.Contains("Intranet|Company|Departments|Finance", Rows("ReportManagedMetadataCollection", "Web_Application", "Group", "Term_Set", "Term_Level1"));
        }

        [Fact]
        public void AuditReport_stores_the_check_in_of_the_library()
        {
            using (Microsoft.SharePoint.SPSite site = new Microsoft.SharePoint.SPSite("http://intranet"))
            {
                Microsoft.SharePoint.SPList docs = site.RootWeb.Lists["Docs"];
                docs.Audit.AuditFlags = Microsoft.SharePoint.SPAuditMaskType.CheckIn;
                Microsoft.SharePoint.SPFile file = docs.RootFolder.Files["plan.docx"];
                file.CheckOut();
                file.CheckIn("reviewed");
            }

            RunReport("Get-AuditReports", "Audit Checked-In Items", 1, "http://intranet/Docs",
                "<DateRange>Custom Date</DateRange><StartDate>" + DateTime.Today.AddDays(-30).ToString("s") + "</StartDate><EndDate>" + DateTime.Today.AddDays(1).ToString("s") + "</EndDate>");

            Assert.Equal(new[] { "http://intranet/Docs/plan.docx|plan.docx" }, Rows("ReportAuditCheckedInItems", "Item_URL", "Item_Name"));
        }

        [Fact]
        public void Site_list_audit_content_type_and_page_reports_store_what_the_farm_file_holds()
        {
            string library = "http://intranet/Shared Documents";

            RunReport("Get-UsageReports", "Site Summary", 1, "http://intranet");
            RunReport("Get-UsageReports", "List Summary", 1, library);
            RunReport("Get-AuditReports", "Audit Visited Items", 1, library, "<DateRange>Custom Date</DateRange><StartDate>2026-06-01</StartDate><EndDate>2026-06-30</EndDate>");
            RunReport("Get-ConfigurationReports", "Site Content Types", 1, "http://intranet");

            Assert.Equal(new[] { "http://intranet|CONTOSO\\spadmin|1" }, Rows("ReportSiteSummary", "Web_URL", "Author", "Number_Of_Sub_Webs"));
            Assert.Equal(new[] { "http://intranet/Shared Documents|spadmin|1" }, Rows("ReportListSummary", "List_URL", "Author", "Number_Of_Items"));
            Assert.Equal(new[] { "http://intranet/Shared Documents/Budget.xlsx|Document|Budget.xlsx|Jane Doe" }, Rows("ReportAuditVisitedItems", "Item_URL", "Item_Type", "Item_Name", "Performed_By"));
            Assert.Contains("Document|Title", Rows("ReportSiteContentTypes", "Content_Type", "Column_References"));

            // Web Pages reads the pages of the web and their web parts from the content database.
            RunReport("Get-UsageReports", "Web Pages", 1, "http://intranet");
            Assert.Equal(new[] { "/SitePages/Home.aspx|Welcome|2|3", "/SitePages/About.aspx||1|1" }, Rows("ReportWebPages", "Web_Page_Url", "Web_Part_Title", "Page_Size", "Total_Size"));
            RunReport("Get-UsageReports", "Web Parts Utilization", 1, "http://intranet");
            // Its join reads the stored page rows of the job and web, the Web Pages report's too (the same job here), so each match may stand twice.
            Assert.Equal(new[] { "Welcome.webpart|Home|/SitePages/Home.aspx" }, Rows("ReportWebPartsUtilization", "Web_Part_Name", "Web_Page_Title", "Web_Page_Url").Distinct());

            // The times and changes, alerts, list workflows, versions and page layouts of a dated web.
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(farm.Replace("<Server Name='SP01' Role='SingleServerFarm' />", "<Server Name='SP01' Role='SingleServerFarm' /><FeatureDefinition Id='f6924d36-2fa8-4f0b-b16d-06b7250180fa' Name='PublishingSite' Scope='Site' />")
                .Replace("Owner='CONTOSO\\spadmin'>", "Owner='CONTOSO\\spadmin' Created='2026-04-01T09:00:00'><List Title='Tasks' Template='GenericList'><Item Title='Order chairs' Created='2026-05-03T09:00:00' Editor='CONTOSO\\john'><Change Kind='Update' Time='2026-05-20T09:00:00' /><Change Kind='Delete' Time='2026-06-16T09:00:00' By='CONTOSO\\jane' /></Item></List>")
                .Replace("<Web Url='hr' Title='Human Resources' Template='STS#0' />", "<List Title='Master Page Gallery' Template='MasterPageCatalog' Url='_catalogs/masterpage'><File Name='ArticleLeft.aspx' Size='3072' /></List>" +
                "<Web Url='hr' Title='Human Resources' Template='STS#0' Created='2026-05-01T09:00:00'><List Title='Policies' Template='DocumentLibrary' Created='2026-05-02T09:00:00'><Field Name='Department' ShowInVersionHistory='true' />" +
                "<File Name='leave.docx' Size='4096' Department='HR' Created='2026-05-03T09:00:00' Modified='2026-06-10T09:00:00'><Version Department='Admin' Modified='2026-05-03T09:00:00' /></File><File Name='rules.docx' Size='512' Created='2026-06-05T09:00:00' /><File Name='forms.docx' Size='512' Created='2026-03-02T09:00:00' />" +
                "<File Name='draft.docx' Size='512' Created='2026-06-06T09:00:00' Modified='2026-06-07T09:00:00' /><File Name='memo.docx' Size='512' Created='2026-06-08T09:00:00' Author='CONTOSO\\jane' Editor='CONTOSO\\spadmin' />" +
                "<WorkflowAssociation Name='Approval' Description='Approve policies'><Workflow Item='leave.docx' Initiator='CONTOSO\\jane' Started='2026-06-11T09:00:00' Status='InProgress' /></WorkflowAssociation></List>" +
                "<List Title='Archive' Template='DocumentLibrary'><File Name='old.docx' Size='2048' Created='2026-06-04T09:00:00'><Change Kind='Delete' Time='2026-06-15T09:00:00' By='CONTOSO\\jane' /></File></List>" +
                "<List Title='Pages' Template='DocumentLibrary' Url='Pages'><File Name='home.aspx' Size='2048' PublishingPageLayout='/_catalogs/masterpage/ArticleLeft.aspx, Article Left' /></List>" +
                "<Alert Title='Policy changes' User='CONTOSO\\jane' List='Policies' Frequency='Daily' Time='2026-06-01T08:00:00' /><Change Kind='Update' Time='2026-06-20T09:00:00' /></Web>")));
            // An item deleted after its changes of June: the item reports pass over it.
            new Microsoft.SharePoint.SPSite("http://intranet/hr").OpenWeb().Lists["Policies"].RootFolder.Files["draft.docx"].Delete();
            string policies = "http://intranet/hr/Policies", june = "<DateRange>Custom Date</DateRange><StartDate>2026-06-01</StartDate><EndDate>2026-06-30</EndDate>";
            // The desktop makes the web list before a usage run (the core library's TaskRunnerCore); the agent's web instance job fills it.
            Execute(connectionString, "Create table ReportListOfURL ([id] int identity(1,1) , [URL] varchar(2500), [AbsoluteUrl] varchar(2500))");
            RunReport("Get-WebInstanceID", "Stale Sites", 1, "http://intranet");
            RunReport("Get-UsageReports", "Site Activity", 2, "http://intranet", june);
            foreach (string report in new[] { "Content Alerts", "Recycle Bin Summary", "Publishing Pages and Layouts", "Stale Sites" })
                RunReport("Get-UsageReports", report, 1, "http://intranet/hr", june);
            RunReport("Get-UsageReports", "List Activity", 3, "http://intranet", june + "<ListTemplates>All</ListTemplates>");
            foreach (string report in new[] { "Stale Lists", "Stale Documents", "List Workflow Settings", "List Workflow Status", "Version History" })
                RunReport("Get-UsageReports", report, 1, policies, june);
            foreach (string report in new[] { "Last Modified Items", "Newly Added Items" })
                RunReport("Get-AuditReports", report, 1, policies, june);
            RunReport("Get-AuditReports", "Last Deleted Items", 1, "http://intranet/hr/Archive", june);
            // On the dated root web, a deleted list item.
            RunReport("Get-AuditReports", "Last Deleted Items", 1, "http://intranet/Lists/Tasks", june);

            Assert.Equal(new[] { "http://intranet/hr|06/20/2026 09:00:00|SharePoint site is updated" }, Rows("ReportSiteActivity", "Web_URL", "Last_Activity_Date", "Last_Activity_Transaction"));
            Assert.Equal(new[] { "Policy changes|CONTOSO\\jane|Policies|Daily" }, Rows("ReportContentAlerts", "Alert_Title", "Owner", "List_Name", "Alert_Frequency"));
            Assert.Equal(new[] { "old|/hr/Archive|06/15/2026 09:00:00|Jane Doe|2" }, Rows("ReportRecycleBinSummary", "Item_Name", "Original_Location", "Deleted_Date", "Deleted_By", "Size"));
            Assert.Equal(new[] { "http://intranet/hr/Pages/home.aspx|ArticleLeft.aspx|3" }, Rows("ReportPublishingPagesAndLayouts", "Page_URL", "Layout_Name", "Layout_Size"));
            Assert.Equal(new[] { "http://intranet/hr|05/01/2026 09:00:00" }, Rows("ReportStaleSites", "Web_URL", "Created_Date"));
            Assert.Equal(new[] { "|06/16/2026 09:00:00||06/16/2026 09:00:00", "rules.docx|06/05/2026 09:00:00|leave.docx|06/10/2026 09:00:00", "|06/15/2026 09:00:00||06/15/2026 09:00:00" }, Rows("ReportListActivity", "First_Activity_Item_Name", "First_Activity_Date", "Last_Activity_Item_Name", "Last_Activity_Date"));
            Assert.Equal(new[] { "http://intranet/hr/Pages" }, Rows("ReportStaleLists", "List_URL"));
            Assert.Equal(new[] { "forms.docx|03/02/2026 09:00:00" }, Rows("ReportStaleDocuments", "Item_Name", "Last_Modified_Date"));
            Assert.Equal(new[] { "Approval|Approve policies" }, Rows("ReportListWorkflowSettings", "Workflow_Name", "Description"));
            Assert.Equal(new[] { "leave.docx|In Progress|CONTOSO\\jane|06/11/2026 09:00:00" }, Rows("ReportListWorkflowStatus", "Item_Name", "Workflow_Status", "Initiator", "Started_On"));
            Assert.Equal(new[] { "leave.docx|2|HR", "leave.docx|1|Admin", "rules.docx|1|", "forms.docx|1|", "memo.docx|1|" }, Rows("ReportVersionHistory", "Item_URL", "Version_ID", "Changed_Value").Select(r => r.Substring(9)));
            Assert.Equal(new[] { "leave.docx|06/10/2026 09:00:00" }, Rows("ReportLastModifiedItems", "item_Name", "modified_Date"));
            Assert.Equal(new[] { "rules.docx|06/05/2026 09:00:00", "memo.docx|06/08/2026 09:00:00" }, Rows("ReportNewlyAddedItems", "item_Name", "created_Date"));
            Assert.Equal("memo.docx|Jane Doe|CONTOSO\\jane", Rows("ReportNewlyAddedItems", "item_Name", "Created_By_Display_Name", "Created_By_UserName").Last());
            Assert.Equal(new[] { "http://intranet/hr/Archive/old.docx|old.docx|06/15/2026 09:00:00|CONTOSO\\jane|", "http://intranet/Lists/Tasks/Order chairs|Order chairs|06/16/2026 09:00:00|CONTOSO\\jane|CONTOSO\\john" }, Rows("ReportLastDeletedItems", "Item_URL", "Item_Name", "Deleted_Date", "Deleted_By_UserName", "Last_Modified_By_UserName"));
        }

        [Fact]
        public void Last_Deleted_Items_stores_the_last_modifier_of_each_item_when_two_items_were_updated_at_the_same_time()
        {
            // Two deleted items of the dated root web, each last updated by another user at the same time.
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(farm.Replace("Owner='CONTOSO\\spadmin'>", "Owner='CONTOSO\\spadmin' Created='2026-04-01T09:00:00'><List Title='Tasks' Template='GenericList'>" +
                "<Item Title='Order chairs' Editor='CONTOSO\\john'><Change Kind='Update' Time='2026-05-20T09:00:00' /><Change Kind='Delete' Time='2026-06-16T09:00:00' By='CONTOSO\\jane' /></Item>" +
                "<Item Title='Order desks' Editor='CONTOSO\\jane'><Change Kind='Update' Time='2026-05-20T09:00:00' /><Change Kind='Delete' Time='2026-06-16T10:00:00' By='CONTOSO\\jane' /></Item></List>")));

            AgentJobTests.Run("<AgentMessage><Job Name='Get-AuditReports' /><ReportName>Last Deleted Items</ReportName><JobId>46</JobId><ReportScope>1</ReportScope><Url>http://intranet/Lists/Tasks</Url><User>1</User><ConString>" +
                ClientKey(connectionString) + "</ConString><DateRange>Custom Date</DateRange><StartDate>2026-06-01</StartDate><EndDate>2026-06-30</EndDate></AgentMessage>");

            Assert.Equal(new[] { "Order chairs|CONTOSO\\john", "Order desks|CONTOSO\\jane" }, Query("SELECT Item_Name + '|' + Last_Modified_By_UserName FROM ReportLastDeletedItems WHERE jobId = 46 ORDER BY Id"));
        }

        [Fact]
        public void WebPages_stores_a_page_whose_extension_is_in_capitals()
        {
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(farm.Replace("<File Name='About.aspx' Size='1024' />", "<File Name='About.ASPX' Size='1024' />")));

            AgentJobTests.Run("<AgentMessage><Job Name='Get-UsageReports' /><ReportName>Web Pages</ReportName><JobId>47</JobId><ReportScope>1</ReportScope><Url>http://intranet</Url><User>1</User><ConString>" + ClientKey(connectionString) + "</ConString></AgentMessage>");

            Assert.Contains("/SitePages/About.ASPX|About", Query("SELECT Web_Page_Url + '|' + Web_Page_Title FROM ReportWebPages WHERE jobId = 47"));
        }

        [Fact]
        public void A_report_on_a_site_that_does_not_exist_still_ends_with_Completed()
        {
            // The report's site cannot be opened, so each family's report fails; the client is still told the job ended.
            foreach (string[] report in new[] { new[] { "Get-UsageReports", "Web Pages" }, new[] { "Get-ConfigurationReports", "Site Settings" },
                new[] { "Get-PolicyReports", "Blocked File Types" }, new[] { "Get-MigrationPlanning", "Site Inventory" } })
            {
                XElement completed = AgentJobTests.DataOf(AgentJobTests.Run("<AgentMessage><Job Name='" + report[0] + "' /><ReportName>" + report[1] + "</ReportName><JobId>45</JobId><ReportScope>1</ReportScope>" +
                    "<Url>http://nosuch</Url><User>1</User><ConString>" + ClientKey(connectionString) + "</ConString></AgentMessage>"), "Completed");

                Assert.True(completed != null, report[0]);
                Assert.Equal(report[1], (string)completed.Element("ReportName"));
            }
        }

        [Fact]
        public void WebInstanceID_sends_the_agent_account_and_stores_the_site_collection_figures()
        {
            // The agent's saved account: the settings file the console writes and the stored profile.
            string folder = string.Format("{0}\\Pelvera\\{1}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dockit SharePoint Manager Service");
            string settingsFile = folder + "\\AgentSettings.xml";
            string before = File.Exists(settingsFile) ? File.ReadAllText(settingsFile) : null;
            Directory.CreateDirectory(folder);
            Pelvera.SPInsight.Core.XmlSerializationManager<AgentSettings>.Serialize(new AgentSettings { UserName = "CONTOSO\\agent005" }, settingsFile);
            ProfileManagerBase.AddProfile("CONTOSO\\agent005", "Secret5!");
            try
            {
                XElement data = AgentJobTests.DataOf(AgentJobTests.Run("<AgentMessage><Job Name='Get-WebInstanceID' /><ReportName>Chart</ReportName><JobId>23</JobId><Url>http://intranet</Url>" +
                    "<User>1</User><ConString>" + ClientKey(connectionString) + "</ConString></AgentMessage>"), "WebInstanceID");

                Assert.Equal("CONTOSO\\agent005", (string)data.Element("UserName"));
                Assert.Equal(ClientKey("Secret5!"), (string)data.Element("Password"));
                Assert.Equal(new[] { "Intranet|Intranet Home" }, Query("SELECT WebApplicationName + '|' + SiteCollectionName FROM PieChartData WHERE jobID = 23"));
                // Two files, the Site Pages library's three and the User Information List's two users (the owner and Jane).
                Assert.Equal(new[] { "Intranet Home|2|5|7" }, Query("SELECT SiteCollectionName + '|' + CAST(TotalSites AS nvarchar(10)) + '|' + CAST(TotalLists AS nvarchar(10)) + '|' + CAST(TotalListItems AS nvarchar(10)) FROM SiteCollectionDetailsForTableData WHERE jobID = 23"));
            }
            finally
            {
                ProfileManagerBase.RemoveProfile("CONTOSO\\agent005");
                if (before == null) File.Delete(settingsFile); else File.WriteAllText(settingsFile, before);
            }
        }

        private string[] Query(string sql)
        {
            System.Data.DataTable result = new System.Data.DataTable();
            using (SqlDataAdapter adapter = new SqlDataAdapter(sql, connectionString))
            {
                adapter.Fill(result);
            }
            return result.Rows.Cast<System.Data.DataRow>().Select(r => Convert.ToString(r[0])).ToArray();
        }

        private void RunReport(string job, string report, int scope, string url, string more = "")
        {
            AgentJobTests.Run("<AgentMessage><Job Name='" + job + "' /><ReportName>" + report + "</ReportName><JobId>42</JobId><ReportScope>" + scope +
                "</ReportScope><Url>" + url + "</Url><User>1</User><ConString>" + ClientKey(connectionString) + "</ConString>" + more + "</AgentMessage>");
        }

        private string[] Rows(string table, params string[] columns)
        {
            System.Data.DataTable result = new System.Data.DataTable();
            using (SqlDataAdapter adapter = new SqlDataAdapter("SELECT " + string.Join(", ", columns.Select(c => "[" + c + "]")) + " FROM " + table + " WHERE [jobId] = 42 ORDER BY [Id]", connectionString))
            {
                adapter.Fill(result);
            }
            return result.Rows.Cast<System.Data.DataRow>().Select(r => string.Join("|", r.ItemArray.Select(Convert.ToString))).ToArray();
        }

        private static string ClientKey(string cs)
        {
            return Pelvera.SPInsight.Core.Models.Utility.Encrypt(Pelvera.SPInsight.Core.Models.Utility.Encrypt(cs) + "SPINSIGHT");
        }

        private static void Execute(string cs, string sql)
        {
            using (SqlConnection connection = new SqlConnection(cs))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                connection.Open();
                command.ExecuteNonQuery();
            }
        }

        private static bool Listening(int port)
        {
            try { using (TcpClient client = new TcpClient()) { client.Connect("127.0.0.1", port); return true; } }
            catch (SocketException) { return false; }
        }
    }
}
