/*
 * Brings one section of a SharePoint comparison up to date, then redraws the tree grid that shows
 * it. The node kind selects one tracker class. Each tracker is built around this CompareTracker,
 * optionally loaded, asked to track changes, and disposed before the next step starts. After that
 * reconciliation, control passes to the grid. Each refresh, expand and collapse step there either
 * runs directly or is posted to the grid's own thread, depending on InvokeRequired.
 */
using System;
using System.Linq;
using System.Windows;
using Microsoft.SharePoint.Client;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;
using System.Threading.Tasks;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        /// <summary>
        /// Reconciles one node kind of the comparison view, then refreshes the tree grid. Any
        /// exception, whether from loading, tracking or the grid calls, is caught and logged, so
        /// callers never see a failure and the steps after the throwing one do not run.
        /// </summary>
        public async Task MergeData(SPTreeNodeType compareNode, bool IsPropertyChanged)
        {
            // One try covers both the tracker stage and the grid stage. A throw while loading or
            // tracking skips every grid step, including making the grid visible.
            try
            {
                // Awaiting this empty dispatcher operation resumes the method only after the WPF
                // dispatcher has run that queued item. Work already queued ahead of it at normal
                // priority is therefore processed first. If Application.Current is null, the
                // resulting exception lands in the catch below.
                await Application.Current.Dispatcher.BeginInvoke(new Action(delegate()
                {
                }));

               // Every case follows the same shape: construct, load only when asked, track,
               // dispose. A node kind with no case here runs no tracker, and the grid steps below
               // still run for it.
               switch (compareNode)
                {
                    // A using block disposes the tracker once TrackChanges finishes or throws. A
                    // throw reaches the outer catch only after that disposal.
                    case SPTreeNodeType.Root:
                        // The tracker receives this CompareTracker, so it works on the same
                        // instance whose _treeGridView is redrawn afterwards.
                        using (Wsps wsps = new Wsps(this))
                        {
                            // Load runs only when IsPropertyChanged is true. Otherwise
                            // TrackChanges works with whatever state the freshly built tracker
                            // holds after construction.
                            if (IsPropertyChanged)
                            {
                                await wsps.Load();
                            }
                            // TrackChanges is awaited inside the block, so disposal never starts
                            // while the comparison is still running.
                            await wsps.TrackChanges();
                        }
                        break;
                    // The farm node uses its own tracker class with the same load-then-track order
                    // as the root node.
                    case SPTreeNodeType.Farm:
                        using (FarmDataTracker farms = new FarmDataTracker(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await farms.Load();
                            }
                            await farms.TrackChanges();
                        }
                        break;
                    // Farm credentials are reconciled by PasswordKeys, following the same pattern
                    // as the farm node.
                    case SPTreeNodeType.Farm_Credentials:
                        using (PasswordKeys passwordKeys = new PasswordKeys(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await passwordKeys.Load();
                            }
                            await passwordKeys.TrackChanges();
                        }
                        break;
                    // With IsPropertyChanged false, web applications are tracked without a fresh
                    // Load.
                    case SPTreeNodeType.WebApplication:
                        using (WebApplications webApplications = new WebApplications(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await webApplications.Load();
                            }
                            await webApplications.TrackChanges();
                        }
                        break;
                    // Site_Collections and the single Site_Collection case below both construct
                    // SiteCollectionCompareTracker. Both node kinds therefore get identical
                    // loading and tracking.
                    case SPTreeNodeType.Site_Collections:
                        using (SiteCollectionCompareTracker siteCollections = new SiteCollectionCompareTracker(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await siteCollections.Load();
                            }
                            await siteCollections.TrackChanges();
                        }
                        break;
                    // Same tracker class as the Site_Collections case above, built anew for this
                    // call.
                    case SPTreeNodeType.Site_Collection:
                        using (SiteCollectionCompareTracker siteCollection = new SiteCollectionCompareTracker(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await siteCollection.Load();
                            }
                            await siteCollection.TrackChanges();
                        }
                        break;
                    // Content databases are handled by their own tracker, disposed before the grid
                    // steps start.
                    case SPTreeNodeType.Content_Database:
                        using (ContentDatabases contentDatabases = new ContentDatabases(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await contentDatabases.Load();
                            }
                            await contentDatabases.TrackChanges();
                        }
                        break;
                    // Webs use WebTracker with the same two awaited steps.
                    case SPTreeNodeType.Web:
                        using (WebTracker webs = new WebTracker(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await webs.Load();
                            }
                            await webs.TrackChanges();
                        }
                        break;
                    // Site contents follow the same construct, optional load, track and dispose
                    // order.
                    case SPTreeNodeType.Site_Contents:
                        using (SiteContents siteContents = new SiteContents(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await siteContents.Load();
                            }
                            await siteContents.TrackChanges();
                        }
                        break;
                    // From here to the end of the switch, each site administration node kind has
                    // its own tracker class. A new node kind needs its own case, keeping Load
                    // before TrackChanges.
                    case SPTreeNodeType.Site_Administration:
                        using (SiteAdministration siteAdministration = new SiteAdministration(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await siteAdministration.Load();
                            }
                            await siteAdministration.TrackChanges();
                        }
                        break;
                    // User information is reconciled separately from the general site
                    // administration node.
                    case SPTreeNodeType.Site_User_Information:
                        using (SiteAdministrationUserInformation siteUserInformation = new SiteAdministrationUserInformation(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await siteUserInformation.Load();
                            }
                            await siteUserInformation.TrackChanges();
                        }
                       break;
                    case SPTreeNodeType.Site_Captures:
                        using (SiteAdministrationSiteCaptures siteCaptures = new SiteAdministrationSiteCaptures(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await siteCaptures.Load();
                            }
                            await siteCaptures.TrackChanges();
                        }
                        break;
                    case SPTreeNodeType.Site_Feature:
                        using (SiteAdministrationFeature siteFeature = new SiteAdministrationFeature(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await siteFeature.Load();
                            }
                            await siteFeature.TrackChanges();
                        }
                        break;
                    case SPTreeNodeType.Site_Solution:
                        using (SiteAdministrationSiteSolution siteSolution = new SiteAdministrationSiteSolution(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await siteSolution.Load();
                            }
                            await siteSolution.TrackChanges();
                        }
                        break;
                    // Application configuration starts the group of Site_Application cases, each
                    // with a dedicated tracker.
                    case SPTreeNodeType.Site_Application_Configuration:
                        using (SiteAdministrationApplications siteApplication = new SiteAdministrationApplications(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await siteApplication.Load();
                            }
                            await siteApplication.TrackChanges();
                        }
                        break;
                    case SPTreeNodeType.Site_Application_Property:
                        using (SiteAdministrationApplicationProperty applicationProperty = new SiteAdministrationApplicationProperty(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await applicationProperty.Load();
                            }
                            await applicationProperty.TrackChanges();
                        }
                        break;
                    case SPTreeNodeType.Site_Application_Solution:
                        using (SiteAdministrationApplicationSolution applicationSolution = new SiteAdministrationApplicationSolution(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await applicationSolution.Load();
                            }
                            await applicationSolution.TrackChanges();
                        }
                        break;
                    // The parentheses around this case label do not change which value it matches.
                    case (SPTreeNodeType.Site_Application_Feature):
                        using (SiteAdministrationApplicationFeature applicationFeature = new SiteAdministrationApplicationFeature(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await applicationFeature.Load();
                            }
                            await applicationFeature.TrackChanges();
                        }
                        break;
                    case SPTreeNodeType.Site_Application_Software:
                        using (SiteAdministrationApplicationSoftware applicationSoftware = new SiteAdministrationApplicationSoftware(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await applicationSoftware.Load();
                            }
                            await applicationSoftware.TrackChanges();
                        }
                        break;
                    case SPTreeNodeType.Site_Application_Patch:
                        using (SiteAdministrationApplicationPatch applicationPatch = new SiteAdministrationApplicationPatch(this))
                        {
                            if (IsPropertyChanged)
                            {
                                await applicationPatch.Load();
                            }
                            await applicationPatch.TrackChanges();
                        }
                        break;
                    case SPTreeNodeType.Site_Application_WebPart:
                        using (SiteAdministrationApplicationWebPart applicationWebPart = new SiteAdministrationApplicationWebPart(this))
                        {
                            if (IsPropertyChanged)
                            {
                               await applicationWebPart.Load();
                            }
                            await applicationWebPart.TrackChanges();
                        }
                        break;
                    // Settings, control templates, page layouts, master pages and themes below all
                    // repeat the same construct, load, track and dispose steps.
                    case SPTreeNodeType.Site_Application_Setting:
                       using (SiteAdministrationApplicationSetting applicationSetting = new SiteAdministrationApplicationSetting(this))
                       {
                           if (IsPropertyChanged)
                           {
                               await applicationSetting.Load();
                           }
                           await applicationSetting.TrackChanges();
                       }
                       break;
                    case SPTreeNodeType.Site_Application_ControlTemplate:
                       using (SiteAdministrationApplicationControlTemplate applicationControlTemplate = new SiteAdministrationApplicationControlTemplate(this))
                       {
                           if (IsPropertyChanged)
                           {
                               await applicationControlTemplate.Load();
                           }
                           await applicationControlTemplate.TrackChanges();
                       }
                       break;
                    case SPTreeNodeType.Site_Application_PageLayouts:
                       using (SiteAdministrationApplicationPageLayouts applicationPageLayouts = new SiteAdministrationApplicationPageLayouts(this))
                       {
                           if (IsPropertyChanged)
                           {
                               await applicationPageLayouts.Load();
                           }
                           await applicationPageLayouts.TrackChanges();
                       }
                       break;
                    case SPTreeNodeType.Site_Application_MasterPage:
                       using (SiteAdministrationApplicationMasterPage applicationMasterPage = new SiteAdministrationApplicationMasterPage(this))
                       {
                           if (IsPropertyChanged)
                           {
                               await applicationMasterPage.Load();
                           }
                           await applicationMasterPage.TrackChanges();
                       }
                       break;
                    case SPTreeNodeType.Site_Application_Theme:
                       using (SiteAdministrationApplicationTheme applicationTheme = new SiteAdministrationApplicationTheme(this))
                       {
                           if (IsPropertyChanged)
                           {
                               await applicationTheme.Load();
                           }
                           await applicationTheme.TrackChanges();
                       }
                       break;
                }
                // InvokeRequired is true when this code runs on a thread other than the one that
                // owns the grid. The call is then posted with BeginInvoke and not awaited, so this
                // method continues before the refresh happens. Posted calls run on the grid's
                // thread in the order they were posted.
                if (this._treeGridView.InvokeRequired)
                {
                    this._treeGridView.BeginInvoke(new Action(delegate()
                    {
                        this._treeGridView.Refresh();
                    }));
                }
                else
                {
                    this._treeGridView.Refresh();
                }

                // Nodes[0] needs at least one top-level node. With none, indexing throws. On the
                // direct path the catch below logs it, but a posted delegate throws later on the
                // grid's thread, outside this try.
                if (this._treeGridView.InvokeRequired)
                {
                    this._treeGridView.BeginInvoke(new Action(delegate()
                    {
                        this._treeGridView.Nodes[0].Expand();
                    }));
                }
                else
                {
                    this._treeGridView.Nodes[0].Expand();
                }

                // Node 0 is collapsed right after being expanded. The loop below expands it again,
                // so for example with two top-level nodes, node 0 goes expanded, collapsed,
                // expanded, and both nodes end expanded.
                if (this._treeGridView.InvokeRequired)
                {
                    this._treeGridView.BeginInvoke(new Action(delegate()
                    {
                        this._treeGridView.Nodes[0].Collapse();
                    }));
                }
                else
                {
                    this._treeGridView.Nodes[0].Collapse();
                }

                // This posted delegate runs after the refresh, expand and collapse posted above,
                // because posted calls keep their order.
                if (this._treeGridView.InvokeRequired)
                {
                   
                    this._treeGridView.BeginInvoke(new Action(delegate()
                    {
                        // i captures the node count once and j walks from 0 to i minus 1. With 3
                        // top-level nodes this expands Nodes[0], Nodes[1] and Nodes[2]. The count
                        // is read when the delegate runs on the grid's thread, not when it is
                        // posted.
                        for (int i = _treeGridView.Nodes.Count,j=0; j < i;j++ )
                        {
                            this._treeGridView.Nodes[j].Expand();
                        }
                    }));
                }
                else
                {
                    // Same loop on the calling thread. It visits only top-level entries of Nodes,
                    // not their children.
                    for (int i = _treeGridView.Nodes.Count, j = 0; j < i; j++)
                    {
                        this._treeGridView.Nodes[j].Expand();
                    }
                }
                // Visible is set directly on both paths, without an InvokeRequired check. When the
                // steps above were posted, this assignment happens before they run.
                this._treeGridView.Visible = true;                                   
                }
            catch (Exception ex)
            {
                // Logged with "TrackBase" as the source and "MergeData()" as the location. The
                // exception is not rethrown, so the returned task completes normally and callers
                // cannot tell the merge failed.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "MergeData()", ex);
            }
        }
    }
}
