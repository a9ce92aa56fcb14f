/*
 * Measures SharePoint storage in two ways. GetWebSize sums document and version sizes for a web
 * and all its subwebs by querying every content database of the web application directly, using a
 * WebID condition built by walking the web tree. GetListStorage instead walks a list's root folder
 * through the object model, adding each file's size and the sizes of its versions. GetUrlZone maps
 * a URL to the alternate-URL zone it belongs to.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using System.Data.SqlClient;

namespace Progress
{
    internal class StorageInspector
    {

        /// <summary>
        ///  This method helps to retrieve the SPUrl zone
        ///</summary>
        public SPUrlZone GetUrlZone(String url)
        {
            // The enum's zero value; it is returned when no alternate URL matches or after an
            // exception is logged.
            SPUrlZone urlZone = new SPUrlZone();
            try
            {
                if (url == null)
                {
                    return SPUrlZone.Default;
                }

                SPWebApplication thisApplication = SPWebApplication.Lookup(new System.Uri(url));
                Uri inputZoneUri = new Uri(url);
                // Returns the zone of the first alternate URL, in collection order, that is a base
                // of the input. For example, an alternate URL at the host root is a base of any
                // page URL on that host.
                foreach (SPAlternateUrl item in thisApplication.AlternateUrls)
                {
                    if (item.Uri.IsBaseOf(inputZoneUri))
                        return item.UrlZone;
                }
                return urlZone;
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogError("CommonFunctions", "GetUrlZone", url, ex.Message);
            }
            return urlZone;

        }
        /// <summary>
        ///  This method helps to retrieve the web size
        ///</summary>
        public long GetWebSize(SPWeb web, SPWebApplication app)
        {
            long websize = 0;
            string query = string.Empty;
            string condition = string.Empty;
            string connectionstring = string.Empty;
            string allDocversionsquery = string.Empty;
            SqlCommand cmd =null;
            SqlConnection con = null;
            // An empty condition, which happens only for a null web, returns 0 without touching
            // the databases.
            condition = GetWebID(web);
            if (string.IsNullOrEmpty(condition))
            {
                return websize;
            }
            // Sizes are summed in megabytes by dividing by 1048576 and are turned back into bytes
            // below. Rows with a null Size are skipped, and the version query sums versions only
            // of documents that pass the same web filter.
            query = "Select sum(Size/1048576.0) from AllDocs where (" + condition + ") and Size  is not null and DeleteTransactionId=0x ";
            allDocversionsquery = "SELECT sum(Size/1048576.0) FROM AllDocVersions WHERE DeleteTransactionId =0x and id IN (SELECT id FROM AllDocs WHERE (" + condition + ") and DeleteTransactionId =0x and Size is not null)";
            // Every content database of the application is queried under elevated privileges and
            // the totals are added, so the web's rows are counted in whichever database holds
            // them.
            SPSecurity.RunWithElevatedPrivileges(delegate()
            {
                foreach (SPContentDatabase Db in app.ContentDatabases)
                {
                    connectionstring = Db.DatabaseConnectionString;
                    using (con = new SqlConnection(connectionstring))
                    {
                        con.Open();
                        if (con != null)
                        {
                            if (con.State == ConnectionState.Open)
                            {
                                long dblsizetotal = 0;
                                cmd = new SqlCommand(query, con);
                                object size = cmd.ExecuteScalar();
                                if (System.DBNull.Value != size)
                                {
                                    // A SUM over no rows yields NULL, which arrives as DBNull and
                                    // counts as 0. Otherwise, for example, 2.5 MB becomes 2.5 ×
                                    // 1048576 = 2621440 bytes, rounded to a whole number.
                                    dblsizetotal = Convert.ToInt64(decimal.Round((decimal)size * 1048576));
                                }
                                websize += dblsizetotal;
                                cmd = null;
                                websize = websize + QueryAllDocVersions(con, allDocversionsquery);
                                con.Close();
                            }
                        }
                    }
                }

            });
            return websize;
        }
        /// <summary>
        /// Builds an OR condition over the ID of the web and of every descendant web, then trims
        /// the result and removes the trailing OR. For a web A with one subweb B this gives
        /// WebID='A' OR  WebId='B'.
        /// </summary>
        private static String GetWebID(SPWeb web)
        {
            // To build the condition (webID1 OR webID2 OR webID3 ....)for AllDocs query we take the list of subWebs
            String listSpwebId = string.Empty;
            if (web != null)
            {
                listSpwebId = string.Format("{0} WebID='{1}' OR ", listSpwebId, web.ID.ToString());
                listSpwebId = GetSubwebID(web, listSpwebId);

                listSpwebId = listSpwebId.Trim();
                if (listSpwebId.StartsWith(","))
                {
                    listSpwebId.Remove(0, 1);
                }
                if (listSpwebId.EndsWith("OR"))
                {
                    listSpwebId = listSpwebId.Remove(listSpwebId.Length - 2, 2);
                }
                return listSpwebId;
            }
            return listSpwebId;
        }
        /// <summary>
        /// Depth-first walk that appends one WebId term per subweb, followed by the terms of that
        /// subweb's own subwebs. Each subweb is disposed once its subtree has been visited.
        /// </summary>
        private static String GetSubwebID(SPWeb web, String listSpwebId)
        {
            SPWebCollection collWeb = web.Webs;
            if (collWeb != null)
            {
                foreach (SPWeb subWeb in collWeb)
                {
                    listSpwebId = string.Format("{0} WebId='{1}' OR ", listSpwebId, subWeb.ID.ToString());
                    listSpwebId.Trim();
                    listSpwebId = GetSubwebID(subWeb, listSpwebId);
                    subWeb.Dispose();
                }
            }
            return listSpwebId.Trim();
        }
        /// <summary>
        /// Runs the version-size query on the already open connection and converts megabytes back
        /// to bytes the same way as the document query; a NULL sum gives 0.
        /// </summary>
        private static long QueryAllDocVersions(SqlConnection con, string query)
        {
            long dblsizetotal = 0;
            using (SqlCommand cmd = new SqlCommand(query, con))
            {
                object size = cmd.ExecuteScalar();
                if (System.DBNull.Value != size)
                {
                    dblsizetotal = Convert.ToInt64(decimal.Round((decimal)size * 1048576));
                }
                else
                {
                    dblsizetotal = 0;
                }
            }
            return dblsizetotal;
        }

        /// <summary>
        /// This method helps to know whether the given SPList is library or not
        /// </summary>
        public bool IsLibrary(SPList list)
        {
            // Catalogs are excluded before anything else, so the type-name fallback below cannot
            // classify them as libraries.
            if (list.BaseTemplate == SPListTemplateType.ListTemplateCatalog || list.BaseTemplate == SPListTemplateType.WebPartCatalog ||
                list.BaseTemplate == SPListTemplateType.WebTemplateCatalog)
            {
                return false;
            }
            if ((int)list.BaseTemplate == 212)
            {
                return false;
            }
            if (list.BaseTemplate == SPListTemplateType.DocumentLibrary || list.BaseTemplate == SPListTemplateType.PictureLibrary ||
                list.BaseTemplate == SPListTemplateType.XMLForm)
            {
                return true;
            }
            string typed = list.GetType().Name;
            if (String.Compare(typed, "SPDocumentLibrary") == 0 || String.Compare(typed, "SPPictureLibrary") == 0)
            {
                return true;
            }

            return false;
        }
        
        /// <summary>
        /// This method helps to retrieve the list storage
        /// </summary>
        public double GetListStorage(SPWeb web, SPList list)
        {
            long nFolders = 0;
            int nfolder = 0;
            double bytes = 0;

            SPFolder folder;
            // Libraries are addressed by their internal name relative to the web, and other lists
            // by the same name under lists/.
            if (IsLibrary(list))
            {
                folder = web.GetFolder(GetListInternalName(list));
            }
            else
            {
                folder = web.GetFolder("lists/" + GetListInternalName(list));
            }
            //Get Folder Count
            GetSubFolderCount(folder, ref nfolder);
            //get list datas like storage size
            GetAllListFiles(folder, ref nFolders, ref bytes);

            // Only the byte total is returned. It covers every file in every subfolder, Forms
            // included, plus all stored versions.
            return bytes;
        }
        
        /// <summary>
        /// This method helps to retrieve the list internal name
        /// </summary>
        private string GetListInternalName(SPList list)
        {
            // Takes the folder segment of the default view URL. /sites/a/Shared
            // Documents/Forms/AllItems.aspx gives Shared Documents once the page and the Forms
            // segment are dropped, and /sites/a/Lists/Tasks/AllItems.aspx gives Tasks. An empty
            // view URL or any exception gives an empty string.
            try
            {
                String internalName = "";
                if (!string.IsNullOrEmpty(list.DefaultViewUrl))
                {
                    internalName = list.DefaultViewUrl;
                    internalName = internalName.Substring(0, internalName.LastIndexOf('/'));
                    if ((internalName + '/').EndsWith("/Forms/"))
                        internalName = internalName.Substring(0, internalName.LastIndexOf('/'));
                    internalName = internalName.Substring(internalName.LastIndexOf('/') + 1);
                }
                return internalName;
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogError("CommonFunctions", "GetListInternalName", list.Title, ex.Message);
            }
            return "";

        }
        /// <summary>
        /// This method helps to retrieve the sub folders count
        /// </summary>
        private void GetSubFolderCount(SPFolder folder, ref int nfolder)
        {
            // Folders named Forms, _t or _w (trimmed, any case) are skipped together with their
            // subfolders. Every other folder, the starting one included, adds one to nfolder.
            if (!(String.Equals(folder.Name.Trim(), "FORMS", StringComparison.InvariantCultureIgnoreCase) ||
             String.Equals(folder.Name.Trim(), "_T", StringComparison.InvariantCultureIgnoreCase) ||
             String.Equals(folder.Name.Trim(), "_W", StringComparison.InvariantCultureIgnoreCase)))
            {
                nfolder++;
                SPFolderCollection subfolders = folder.SubFolders;
                if (subfolders != null)
                {
                    foreach (SPFolder eachfolder in subfolders)
                    {
                        GetSubFolderCount(eachfolder, ref nfolder);
                    }
                }
            }
        }

        /// <summary>
        /// This method helps to retrieve the lis files
        /// </summary>       
        private void GetAllListFiles(SPFolder folder, ref long nFolders, ref double bytes)
        {
            // nFolders counts every visited folder, including the starting one. bytes adds each
            // file's TotalLength and the Size of each entry in its version collection, then the
            // method recurses into all subfolders.
            nFolders++;
            // get all files in folder
            foreach (SPFile file in folder.Files)
            {
                bytes = bytes + file.TotalLength;
                // Adds the size of every entry of the version list.
                for (int i = 0; i < file.Versions.Count; i++)
                {
                    bytes = bytes + file.Versions[i].Size;
                }
            }
            // recurse into subfolders of folder
            foreach (SPFolder subfolder in folder.SubFolders)
            {
                GetAllListFiles(subfolder, ref nFolders, ref bytes);
            }
        }
    }
}
