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

namespace SPInsight.Tests.Part005
{
    /// <summary>
    /// The report families: the agent decrypts the connection string of the request and hands the
    /// report to 013's collector, which stores its rows in the report database (the SQL Server
    /// stand-in on 127.0.0.1, port SQLSTANDIN_PORT or 14330, started here when nothing listens).
    /// </summary>
    [Collection("Part005 farm")]
    public class ReportFamilyTests : IClassFixture<ReportFamilyTests.ReportDatabase>
    {
        private readonly string connectionString;
        private readonly string farm;

        /// <summary>The report database, created once for the class as the desktop creates it: through 010's EF context.</summary>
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
            // The desktop side (010) encrypts the connection string twice, with a fixed suffix between.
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
            RunReport("Get-ConfigurationReports", "Site Settings", 1, "http://intranet");

            Assert.Equal(new[] { "http://intranet|Intranet Home" }, Rows("ReportSiteSettings", "Web_URL", "Web_Title"));
        }

        [Fact]
        public void ConfigurationReport_stores_the_workflows_running_on_each_web()
        {
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(farm.Replace("<Web Url='hr' Title='Human Resources' Template='STS#0' />", "<Web Url='hr' Title='Human Resources' Template='STS#0'>" +
                "<WorkflowAssociation Name='Site Review'><Workflow Initiator='CONTOSO\\jane'><Task Title='Review the site' AssignedTo='CONTOSO\\jane' DueDate='2026-06-12T17:00:00' Status='Not Started' /></Workflow></WorkflowAssociation></Web>")));

            RunReport("Get-ConfigurationReports", "Site Workflows", 2, "http://intranet");

            Assert.Equal(new[] { "http://intranet/hr|Site Review|CONTOSO\\jane|Running|Review the site|CONTOSO\\jane|Not Started" },
                Rows("ReportSiteWorkflows", "Web_URL", "Workflow_Name", "Initiator", "Workflow_Status", "Task_Title", "Task_Assigned_To", "Task_Status"));
        }

        [Fact]
        public void AuditReport_stores_the_features_activated_on_the_farm()
        {
            RunReport("Get-AuditReports", "Farm Features", 1, "http://intranet");

            Assert.Equal(new[] { "SpellChecking|False|1.0" }, Rows("ReportFarmFeatures", "feature_Name", "hidden", "version"));
        }

        [Fact]
        public void SecurityReport_stores_the_groups_of_the_web()
        {
            RunReport("Get-SecurityReports", "Site Permissions", 1, "http://intranet");

            Assert.Contains("http://intranet|Intranet Members|Contribute|Jane Doe", Rows("ReportSitePermissions", "Web_URL", "Groups_Or_Users", "Permission_Levels", "Members"));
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
            // Its join reads every stored page row, the Web Pages job's too, so each match may stand twice.
            Assert.Equal(new[] { "Welcome.webpart|Home|/SitePages/Home.aspx" }, Rows("ReportWebPartsUtilization", "Web_Part_Name", "Web_Page_Title", "Web_Page_Url").Distinct());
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
                Assert.Equal(new[] { "Intranet Home|2|5|5" }, Query("SELECT SiteCollectionName + '|' + CAST(TotalSites AS nvarchar(10)) + '|' + CAST(TotalLists AS nvarchar(10)) + '|' + CAST(TotalListItems AS nvarchar(10)) FROM SiteCollectionDetailsForTableData WHERE jobID = 23"));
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
