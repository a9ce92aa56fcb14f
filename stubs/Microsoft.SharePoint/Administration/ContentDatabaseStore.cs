// Stand-in for SharePoint's server object model: the content databases on a SQL server. The
// environment variable SPSTUB_CONTENT_SQL holds the connection string of that server (the SQL
// Server stand-in, stubs/SqlServer), without a database; then each content database is the
// database of its name there (SPDatabase.DatabaseConnectionString), and loading a farm writes into
// it, for the farm's webs, the rows that the collectors read directly: AllDocs (the lists' files),
// AllDocVersions (their versions), AllWebParts (the web parts of the pages), RecycleBin (the
// files and list items in the recycle bin, whose AllDocs rows stay) and EventCache (the last update of each of
// these, by its last editor), with only the columns those queries read. Without the variable nothing is written.
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Web.UI.WebControls.WebParts;
using Microsoft.SharePoint.WebPartPages;

namespace Microsoft.SharePoint.Administration
{
    internal static class ContentDatabaseStore
    {
        internal const string EnvironmentVariable = "SPSTUB_CONTENT_SQL";

        /// <summary>A web part that the farm file puts on a page, with the size it takes in the database.</summary>
        sealed class StatedWebPart : WebPart { internal int Size; }

        /// <summary>The connection string of the named database on the server the setting names, or null.</summary>
        internal static string ConnectionString(string database)
        {
            string server = Environment.GetEnvironmentVariable(EnvironmentVariable);
            return string.IsNullOrEmpty(server) ? null : new SqlConnectionStringBuilder(server) { InitialCatalog = database }.ConnectionString;
        }

        internal static void AddWebPart(SPFile page, string title, int size)
        {
            page.GetLimitedWebPartManager(PersonalizationScope.Shared).AddWebPart(new StatedWebPart { Title = title, Size = size }, "Main", 0);
        }

        /// <summary>Writes the rows of every content database of the farm, each holding its site collections' webs.</summary>
        internal static void Write(SPFarm farm)
        {
            if (ConnectionString("master") == null) return;
            foreach (SPWebApplication app in farm.AllWebApplications())
                foreach (SPContentDatabase db in app.ContentDatabases)
                    Write(db, app.Sites.Items.Where(s => s.ContentDatabase == db));
        }

        static void Write(SPContentDatabase db, IEnumerable<SPSite> sites)
        {
            using (var master = new SqlConnection(ConnectionString("master")))
            {
                master.Open();
                if ((int)Command(master, "SELECT COUNT(*) FROM sys.databases WHERE name = @p0", db.Name).ExecuteScalar() == 0)
                    Command(master, "CREATE DATABASE [" + db.Name.Replace("]", "]]") + "]").ExecuteNonQuery();
            }
            using (var connection = new SqlConnection(db.DatabaseConnectionString))
            {
                connection.Open();
                Command(connection, "IF OBJECT_ID('AllDocs') IS NOT NULL DROP TABLE AllDocs").ExecuteNonQuery();
                Command(connection, "IF OBJECT_ID('AllDocVersions') IS NOT NULL DROP TABLE AllDocVersions").ExecuteNonQuery();
                Command(connection, "IF OBJECT_ID('AllWebParts') IS NOT NULL DROP TABLE AllWebParts").ExecuteNonQuery();
                Command(connection, "CREATE TABLE AllDocs (Id uniqueidentifier NOT NULL, SiteId uniqueidentifier NOT NULL, WebId uniqueidentifier NOT NULL, DirName nvarchar(256) NOT NULL, " +
                    "LeafName nvarchar(128) NOT NULL, Extension nvarchar(128) NOT NULL, Size int NULL, TimeCreated datetime NOT NULL, TimeLastModified datetime NOT NULL, " +
                    "SetupPathUser nvarchar(255) NULL, DeleteTransactionId varbinary(16) NOT NULL)").ExecuteNonQuery();
                Command(connection, "CREATE TABLE AllDocVersions (Id uniqueidentifier NOT NULL, Size int NULL, DeleteTransactionId varbinary(16) NOT NULL)").ExecuteNonQuery();
                Command(connection, "CREATE TABLE AllWebParts (tp_ID uniqueidentifier NOT NULL, tp_Size int NOT NULL)").ExecuteNonQuery();
                Command(connection, "IF OBJECT_ID('RecycleBin') IS NOT NULL DROP TABLE RecycleBin").ExecuteNonQuery();
                Command(connection, "IF OBJECT_ID('EventCache') IS NOT NULL DROP TABLE EventCache").ExecuteNonQuery();
                Command(connection, "CREATE TABLE RecycleBin (DocId uniqueidentifier NOT NULL, Title nvarchar(255) NULL, DeleteUserId int NOT NULL, AuthorId int NOT NULL)").ExecuteNonQuery();
                Command(connection, "CREATE TABLE EventCache (DocId uniqueidentifier NOT NULL, EventType int NOT NULL, EventTime datetime NOT NULL, ModifiedBy nvarchar(255) NULL)").ExecuteNonQuery();
                foreach (SPSite site in sites)
                    foreach (SPRecycleBinItem item in site.RecycleBin.Items)
                        Write(connection, site, item);
                foreach (SPSite site in sites)
                    foreach (SPWeb web in site.AllWebs)
                        foreach (SPList list in web.Lists)
                            foreach (SPFile file in list.Store.Select(i => i.FileCore).Where(f => f != null))
                                Write(connection, site, web, file);
            }
        }

        static void Write(SqlConnection connection, SPSite site, SPWeb web, SPFile file)
        {
            string url = file.ServerRelativeUrl;
            int dot = file.Name.LastIndexOf('.');
            Command(connection, "INSERT INTO AllDocs (Id, SiteId, WebId, DirName, LeafName, Extension, Size, TimeCreated, TimeLastModified, SetupPathUser, DeleteTransactionId) " +
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, 0x)", file.UniqueId, site.ID, web.ID, url.Substring(0, url.LastIndexOf('/')).TrimStart('/'),
                file.Name, dot < 0 ? "" : file.Name.Substring(dot + 1), (int)file.Length, file.TimeCreated.ToUniversalTime(), file.TimeLastModified.ToUniversalTime(),
                file.Author == null ? (object)DBNull.Value : file.Author.LoginName).ExecuteNonQuery();
            foreach (SPFileVersion version in file.Versions)
                Command(connection, "INSERT INTO AllDocVersions (Id, Size, DeleteTransactionId) VALUES (@p0, @p1, 0x)", file.UniqueId, version.Size).ExecuteNonQuery();
            SPLimitedWebPartManager manager = file.GetLimitedWebPartManager(PersonalizationScope.Shared);
            foreach (StatedWebPart part in manager.WebParts.OfType<StatedWebPart>())
                Command(connection, "INSERT INTO AllWebParts (tp_ID, tp_Size) VALUES (@p0, @p1)", manager.GetStorageKey(part), part.Size).ExecuteNonQuery();
        }

        static void Write(SqlConnection connection, SPSite site, SPRecycleBinItem item)
        {
            int dot = item.LeafName.LastIndexOf('.');
            Command(connection, "INSERT INTO AllDocs (Id, SiteId, WebId, DirName, LeafName, Extension, Size, TimeCreated, TimeLastModified, SetupPathUser, DeleteTransactionId) " +
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, NULL, 0x01)", item.DocId, site.ID, item.WebId, item.DirName.TrimStart('/'), item.LeafName,
                dot < 0 ? "" : item.LeafName.Substring(dot + 1), (int)item.Size, item.TimeCreated.ToUniversalTime(), item.DeletedDate.ToUniversalTime()).ExecuteNonQuery();
            Command(connection, "INSERT INTO RecycleBin (DocId, Title, DeleteUserId, AuthorId) VALUES (@p0, @p1, @p2, @p3)", item.DocId, item.ItemType == SPRecycleBinItemType.File ? item.LeafName : item.Title,
                item.DeletedBy == null ? 0 : item.DeletedBy.ID, item.Author == null ? 0 : item.Author.ID).ExecuteNonQuery();
            // Its last update (event 8194), by the item's last editor.
            SPChange update = site.Store.ChangeLog.OfType<SPChangeItem>().Where(c => c.UniqueId == item.DocId && c.ChangeType == SPChangeType.Update).OrderBy(c => c.Time).LastOrDefault();
            if (update != null)
                Command(connection, "INSERT INTO EventCache (DocId, EventType, EventTime, ModifiedBy) VALUES (@p0, @p1, @p2, @p3)", item.DocId, 8194, update.Time.ToUniversalTime(), item.EditorName).ExecuteNonQuery();
        }

        static SqlCommand Command(SqlConnection connection, string sql, params object[] values)
        {
            var command = new SqlCommand(sql, connection);
            for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
            return command;
        }
    }
}
