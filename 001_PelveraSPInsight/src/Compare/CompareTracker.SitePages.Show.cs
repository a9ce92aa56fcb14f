/*
 * Builds a site-page comparison tree in the tree grid. Each site key from the primary job becomes
 * a parent row, and each distinct page found under the matching compared sites becomes a child
 * row. Webs and pages are paired across jobs by server-relative URL and page title when the agent
 * type is DifferentAgent, and by web ID and page Id otherwise. Each job's values go in the column
 * whose position matches that job's entry in trackerBase._settings. Child rows are coloured
 * against the primary job's copy of the page and carry their comparison details in Tag. Grid,
 * settings, webs, connection string and agent type are all read from trackerBase.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Pelvera.SPInsight.Core;
using Pelvera.Windows.Application;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models; 
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;


namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker:IDisposable
    {
        internal partial class SitePageTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Fills the tree grid with one parent row per primary-job site and one child row per
            /// site page, one column per entry of trackerBase._settings. Being async void, exceptions
            /// surface only through the catch below and callers cannot await completion.
            /// </summary>
            public async void ShowData(WebTemplate model)
            {
                // The context is opened before the thread check, so a call that hops to the UI
                // thread disposes this context unused and the re-entered call opens its own.
                using (SharePointContext db = new SharePointContext(trackerBase.DBConnectionString.GetConnectionString()))
                {
                try
                {
                        // The grid must be rebuilt on its owning thread. An off-thread call
                        // re-posts itself with the same model through BeginInvoke and returns at
                        // once, so that caller gets control back before any rows exist.
                        if (trackerBase._treeGridView.InvokeRequired)
                        {
                            trackerBase._treeGridView.BeginInvoke(new Action(() => ShowData(model)));
                            return;
                        }
                        // Clearing first means each call replaces the whole tree instead of
                        // appending to what an earlier call built.
                        trackerBase._treeGridView.Nodes.Clear();
                        // Only the first node marked primary counts. With none, FirstOrDefault
                        // yields 0 and that value is passed on as the job id.
                        int jobid = trackerBase.nodeInfoList.Where(m => m.IsPrimary == true).Select(m => m.JobId).FirstOrDefault();
                        List<string> webKeys = new List<string>();
                        List<Web> pwModel = new List<Web>();
                        // GetPrimarySite returns the primary job's webs and fills webKeys through
                        // ref. The keys drive the parent rows, while pwModel is searched later for
                        // the primary copy of each web.
                        pwModel = trackerBase.GetPrimarySite(jobid, ref webKeys);
                        // The HashSet drops repeated keys so each site gets a single parent row.
                        HashSet<string> purl = new HashSet<string>(webKeys);
                        foreach (string Url in purl)
                        {
                            TreeGridNode row = null;
                            // When the grid reports a cross-thread call, the node is added inside
                            // a delegate run through the WPF application dispatcher and awaited,
                            // so row is assigned before the image and cells are set below.
                            if (trackerBase._treeGridView.InvokeRequired)
                            {
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(delegate
                                {
                                    row = trackerBase._treeGridView.Nodes.Add("");
                                }));
                            }
                            else
                            {                             
                                row = trackerBase._treeGridView.Nodes.Add("");
                            }
                            row.Image = trackerBase._imageList.Images["site"];
                                                                                  
                            List<Web> webOrgn = new List<Web>();
                            List<SitePage> addedSitePage = new List<SitePage>();
                         
                            // pnodeIndex locates the primary job's own web for this key, matched
                            // the same way the keys were built. A value of -1 means the primary
                            // job has no such web, and every child cell then gets only the page
                            // title with no differences.
                            int pnodeIndex = 0;
                            if (trackerBase._agentType == AgentType.DifferentAgent)
                                pnodeIndex = pwModel.FindIndex(m => m.ServerRelativeUrl == Url);
                            else
                                pnodeIndex = pwModel.FindIndex(m => m.ID == Url);   
                            
                            // webOrgn holds every compared web, from any job, sharing this key.
                            // Its first element decides which pass of the loop below builds the
                            // child rows.
                            if (trackerBase._agentType == AgentType.DifferentAgent)
                                webOrgn.AddRange(trackerBase.compareDataModelWebs.Where(m => m.ServerRelativeUrl == Url).ToList());
                            else
                                webOrgn.AddRange(trackerBase.compareDataModelWebs.Where(m => m.ID == Url).ToList());

                            foreach (Web web in webOrgn)
                            {                                   
                                // o is the column index and advances for every settings entry,
                                // matched or not, so column positions follow the order of
                                // trackerBase._settings.
                                int o = 0;

                                foreach (InventorySettings item in trackerBase._settings)
                                {
                                    // A web fills only the column of the settings entry whose
                                    // UniqueId equals its JobId. For example, with settings for
                                    // jobs 7, 9 and 12, a web of job 9 writes column 1.
                                    if (web.JobId == item.UniqueId)
                                    {                                        
                                        string wurl = web.Url;
                                        List<string> webp = new List<string>();
                                         
                                     // ToList returns a list, possibly empty, so the null check
                                     // below always passes and the key collection always runs.
                                     // addedSitePage is queried again before its contents are
                                     // read.
                                     if (trackerBase._agentType == AgentType.DifferentAgent)
                                    addedSitePage = db.SitePages.Where(m => m.ServerRelativeUrl == web.ServerRelativeUrl && m.JobId == web.JobId).AsEnumerable().ToList();
                                else
                                    addedSitePage = db.SitePages.Where(m => m.WebId == web.ID && m.JobId == web.JobId).AsEnumerable().ToList();
                                   
                                                    if (addedSitePage != null)
                                        {
                                            // Keys come from the pages of every web in webOrgn,
                                            // not only the current one, so a page present in any
                                            // job produces a row. Keys are titles under
                                            // DifferentAgent and Id strings otherwise.
                                            foreach (Web site in webOrgn)
                                            {
                                                if (trackerBase._agentType == AgentType.DifferentAgent)
                                                    webp.AddRange(db.SitePages.Where(m => m.ServerRelativeUrl == site.ServerRelativeUrl && m.JobId == site.JobId).AsEnumerable().Select(sitepage => sitepage.SitePageTitle.ToString()).ToList());
                                                else
                                                    webp.AddRange(db.SitePages.Where(m => m.WebId == site.ID && m.JobId == site.JobId).AsEnumerable().Select(sitepage => sitepage.Id.ToString()).ToList());
                                            }
                                        }

                                        // Deduplicating the keys gives a page that exists in
                                        // several jobs a single child row.
                                        HashSet<string> url = new HashSet<string>(webp);
                                        
                                        foreach (string Name in url)
                                        {                                            
                                            TreeGridNode sitePagerow = null;
                                            // Child rows are created only while handling the first
                                            // web of webOrgn. Passes for later webs still collect
                                            // the keys, but they only add their own cell to the
                                            // parent row.
                                            if (web == webOrgn[0])
                                            {                                                
                                                if (trackerBase._treeGridView.InvokeRequired)
                                                {
                                                    await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(delegate
                                                    {     
                                                        sitePagerow = row.Nodes.Add("");
                                                    }));
                                                }
                                                else
                                                {
                                                    sitePagerow = row.Nodes.Add("");
                                                }
                                                
                                                // comparison gathers one ComparisonDetails per job
                                                // in which this page was found. The whole list
                                                // becomes the child row's Tag.
                                                List<ComparisonDetails> comparison = new List<ComparisonDetails>();
                                                foreach (Web origineWeb in webOrgn)
                                                {
                                                    // c counts every settings entry, just as o does, so
                                                    // a child cell lines up under the parent-row cell of
                                                    // the same job.
                                                    int c = 0;
                                                    foreach (InventorySettings itm in trackerBase._settings)
                                                    {
                                                        if (origineWeb.JobId == itm.UniqueId)
                                                        {
                                                            if (trackerBase._agentType == AgentType.DifferentAgent)
                                                                addedSitePage = db.SitePages.Where(m => m.ServerRelativeUrl == origineWeb.ServerRelativeUrl && m.JobId == origineWeb.JobId).AsEnumerable().ToList();
                                                            else
                                                                addedSitePage = db.SitePages.Where(m => m.WebId == origineWeb.ID && m.JobId == origineWeb.JobId).AsEnumerable().ToList();

                                                            if (addedSitePage != null)
                                                            {

                                                                int index = 0;
                                                                // Under DifferentAgent the page is looked up by
                                                                // SitePageTitle, the value the row keys were built
                                                                // from; otherwise both sides use the page Id.
                                                                if (trackerBase._agentType == AgentType.DifferentAgent)
                                                                    index = addedSitePage.FindIndex(m => m.SitePageTitle == Name);
                                                                else                                                                 
                                                                index = addedSitePage.FindIndex(m => m.Id == Name);                                                                                                                         

                                                                // Type is always set, but UniqueId and JobId are
                                                                // filled only when the page exists in this job.
                                                                ComparisonDetails details = new ComparisonDetails();
                                                                details.Type = SPTreeNodeType.SitePage;
                                                                if (!index.Equals(-1))
                                                                {
                                                                    SitePage model1 = addedSitePage[index];
                                                                    SitePagesViewModel rootMmodel1 = new SitePagesViewModel(model1);
                                                                    details.UniqueId = model1.uniqueId;
                                                                    details.JobId = origineWeb.JobId;
                                                                    

                                                                    string url1 = model1.SitePageTitle;
                                                                    // When the primary job has this web, its pages are
                                                                    // fetched and searched with the same key to give the
                                                                    // baseline copy of the page.
                                                                    if (!pnodeIndex.Equals(-1))
                                                                    {
                                                                        Web modelweb = pwModel[pnodeIndex];
                                                                        if (trackerBase._agentType == AgentType.DifferentAgent)
                                                                            addedSitePage = db.SitePages.Where(m => m.ServerRelativeUrl == modelweb.ServerRelativeUrl && m.JobId == modelweb.JobId).AsEnumerable().ToList();
                                                                        else
                                                                            addedSitePage = db.SitePages.Where(m => m.WebId == modelweb.ID && m.JobId == modelweb.JobId).AsEnumerable().ToList();
                                                                    
                                                                        int w = 0;
                                                                        if (trackerBase._agentType == AgentType.DifferentAgent)
                                                                            w = addedSitePage.FindIndex(m => m.SitePageTitle == Name);
                                                                        else                                                                            
                                                                        w = addedSitePage.FindIndex(m => m.Id == Name);                                                                        
                                                                        

                                                                        if (!w.Equals(-1))
                                                                        {
                                                                            SitePagesViewModel olderWeb = new SitePagesViewModel(addedSitePage[w]);
                                                                            // GetDifference takes the primary job's copy first
                                                                            // and this job's copy second. A non-empty result
                                                                            // turns the row red below.
                                                                            details.differences = SitePagesViewModelExtension.GetDifference(olderWeb, rootMmodel1);
                                                                            

                                                                        }
                                                                        else
                                                                        {

                                                                            // The page is absent from the primary job, so the
                                                                            // row turns DarkGreen with no differences. The blank
                                                                            // written here is replaced by the title a few lines
                                                                            // further down.
                                                                            sitePagerow.Cells[c].Value = "";
                                                                            sitePagerow.DefaultCellStyle.ForeColor = Color.DarkGreen;                                                                            
                                                                            details.differences = new List<string>();
                                                                        }
                                                                    }
                                                                    else
                                                                    {                                                                       
                                                                         // Without a primary web there is nothing to compare
                                                                         // against, so only the title is shown and the
                                                                         // differences list stays empty.
                                                                         sitePagerow.Cells[c].Value = model1.SitePageTitle;                                                                      
                                                                        details.differences = new List<string>();
                                                                    }
                                                                    DataGridViewCell row12 = sitePagerow.Cells[c];
                                                                    // This runs in every found case and overwrites
                                                                    // whatever the branches above wrote, so a found
                                                                    // page's cell always ends up showing its
                                                                    // SitePageTitle.
                                                                    row12.Value = url1;                                                                     
                                                                    comparison.Add(details);
                                                                }
                                                                else
                                                                {                                                                    
                                                                     // The page is missing in this job: its cell stays
                                                                     // blank, and its details are left out of comparison,
                                                                     // so Tag lists only the jobs that have the page.
                                                                     sitePagerow.Cells[c].Value = "";                                                                                                                                         
                                                                    details.differences = new List<string>();
                                                                }
                                                                // Colours apply to the whole row and may be set once
                                                                // per column, so the last assignment wins. For
                                                                // example, red set for column 0 followed by
                                                                // DarkGreen for column 2 leaves the row green.
                                                                if (details.differences.Count > 0)
                                                                {
                                                                    sitePagerow.DefaultCellStyle.ForeColor = Color.Red;
                                                                }
                                                                // Tag is reassigned to the same list on every
                                                                // matched column, so after the loop it holds the
                                                                // details for all jobs where the page was found.
                                                                sitePagerow.Tag = comparison;
                                                            }
                                                        }
                                                        c++;
                                                    }
                                                }
                                            }
                                        }
                                        // The parent row's cell for this job is filled with the
                                        // web's Url only after its child rows have been handled.
                                        DataGridViewCell r = row.Cells[o];
                                        r.Value = wurl;                                       
                                    }
                                    // o advances even when the entry did not match, keeping column
                                    // positions tied to the order of the settings entries.
                                    o++;
                                }
                            }
                            
                        }
                }
                catch (Exception ex)
                {                   
                    // Any exception ends the whole rebuild and leaves the rows added so far in the
                    // grid. The error is logged under these form and method names and is not
                    // rethrown.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeTrackerForm", "ShowData(WebTemplate)", ex);
                }
                }
            }

        }
    }
}
