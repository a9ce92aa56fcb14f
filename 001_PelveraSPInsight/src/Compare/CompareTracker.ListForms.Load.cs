/*
 * Rebuilds the stored source and target list-form comparison tables. It clears both tables and
 * groups the lists from every job by a key: title, title plus parent web URL, or list ID,
 * depending on agent type and scope. For each group it collects the distinct form keys found in
 * any of its lists. Forms from the primary job's list become source rows, and matching forms from
 * the other jobs become target rows that are compared property by property with the source and
 * linked to it. Each row is saved as soon as it is built and errors are logged; afterwards a final
 * save runs, the ListForms node is registered and the context is disposed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class TrackBase : ITracker, IDisposable
        {
            /// <summary>
            /// Works from two shared collections: _agent.compareDataModelList holds the lists of
            /// all jobs, and _agent.nodeInfoList ties each job ID to a primary flag and the
            /// relative URL used to build expected form URLs.
            /// </summary>
            private async Task LoadListForms()
            {
                // The context is created outside the try so that the finally block can always save
                // and dispose it.
                Core.Models.DataModels.SharePointContext context = new Core.Models.DataModels.SharePointContext(_agent.DBConnectionString.GetConnectionString());

                try
                {
                    // The removals are only marked here. They reach the database with the first
                    // SaveChangesAsync below or the SaveChanges in the finally block, so old rows
                    // are cleared even when no new row is built.
                    context.SourceListForms.RemoveRange(context.SourceListForms);
                    context.TargetListForms.RemoveRange(context.TargetListForms);

                    var formsForPrimaryJobs = _agent.nodeInfoList.Where(m => m.IsPrimary).Select(m => m.JobId);
                    // FirstOrDefault over the projected job IDs gives 0 when no node is primary,
                    // and selectedlists then holds only lists whose JobId is 0.
                    int primaryjobid = formsForPrimaryJobs.FirstOrDefault();

                    List<Core.Models.DataModels.List> selectedlists = new List<Core.Models.DataModels.List>();
                    List<ListProperty> lstproperties = new List<ListProperty>();
                    if (_agent.compareDataModelList != null)
                    {
                        IEnumerable<ListProperty> lstitems;
                        // When the jobs run on different agents, lists are keyed by title and
                        // parent web URL. Otherwise they are keyed by list ID.
                        if (_agent._agentType == AgentType.DifferentAgent)
                        {
                            lstitems = from lst in _agent.compareDataModelList
                                       select new ListProperty
                                       {
                                           Title = lst.Title,
                                           Url = lst.ParentWebUrl
                                       };
                        }
                        else
                        {
                            lstitems = from lst in _agent.compareDataModelList
                                       select new ListProperty
                                       {
                                           Id = lst.ID
                                       };
                        }
                        // Builds the unique keys with a linear search, so a list that appears in
                        // several jobs contributes its key once. Under Scope 3 only Title is
                        // compared, even though Url is still filled in.
                        foreach (ListProperty lstproperty in lstitems)
                        {
                            bool lstexists = false;
                            if (_agent._agentType == AgentType.DifferentAgent)
                            {
                                // With Scope 3 lists with the same title on different webs count
                                // as one list. Under any other scope the parent web URL is part of
                                // the key.
                                if (_agent._settings[0].Scope == 3)
                                {
                                    lstexists = lstproperties.Where(m => m.Title == lstproperty.Title).Count() > 0;
                                }
                                else
                                {
                                    lstexists = lstproperties.Where(m => m.Title == lstproperty.Title && m.Url == lstproperty.Url).Count() > 0;
                                }
                            }
                            else
                            {
                                lstexists = lstproperties.Where(m => m.Id == lstproperty.Id).Count() > 0;
                            }
                            if (!lstexists)
                            {
                                lstproperties.Add(lstproperty);
                            }
                        }
                        // selectedlists holds the primary job's lists. The index found in it below
                        // points to the reference list for a key.
                        selectedlists.AddRange(_agent.compareDataModelList.Where(m => m.JobId == primaryjobid));
                    }
                    HashSet<ListProperty> hashset = new HashSet<ListProperty>(lstproperties);
                    lstproperties = null;
                    foreach (ListProperty value in hashset)
                    {
                        List<Core.Models.DataModels.List> listads = new List<Core.Models.DataModels.List>();
                        int listindex = 0;
                        if (_agent._agentType == AgentType.DifferentAgent)
                        {
                            if (_agent._settings[0].Scope == 3)
                            {
                                // listindex stays -1 when the primary job has no list for this
                                // key. No source rows are then written and no properties are
                                // compared for that key.
                                listindex = selectedlists.FindIndex(m => m.Title == value.Title);
                            }
                            else
                            {
                                listindex = selectedlists.FindIndex(m => m.Title == value.Title && m.ParentWebUrl == value.Url);
                            }
                        }
                        else
                        {
                            listindex = selectedlists.FindIndex(m => m.ID == value.Id);
                        }
                        if (_agent._agentType == AgentType.DifferentAgent)
                        {
                            if (_agent._settings[0].Scope == 3)
                            {
                                // listads gathers the matching list from every job, the primary
                                // one included, in the order of compareDataModelList.
                                listads.AddRange(_agent.compareDataModelList.Where(lst => lst.Title == value.Title).ToList());
                            }
                            else
                            {
                                listads.AddRange(_agent.compareDataModelList.Where(lst => lst.Title == value.Title && lst.ParentWebUrl == value.Url).ToList());
                            }
                        }
                        else
                        {
                            listads.AddRange(_agent.compareDataModelList.Where(lst => lst.ID == value.Id).ToList());
                        }
                        foreach (Core.Models.DataModels.List listad in listads)
                        {
                            foreach (SPTreeNodeInformation node in _agent.nodeInfoList)
                            {
                                // Only nodes that belong to this list's job go on, so the form
                                // work for a list runs once for each matching node.
                                if (listad.JobId != node.JobId)
                                {
                                    continue;
                                }
                                List<string> allformstrings = new List<string>();
                                if (listad.ListForms != null)
                                {
                                    // Form keys are collected from every list in the group, not
                                    // just from listad. A form that exists in only one job
                                    // therefore still yields a key and can give a source-only or
                                    // target-only row.
                                    foreach (Core.Models.DataModels.List formlist in listads.Where(l => l.ListForms != null))
                                    {
                                        if (_agent._agentType == AgentType.DifferentAgent)
                                        {
                                            // IndexOf('/', 1) finds the second slash, so the first
                                            // URL segment is dropped:
                                            // '/web/Lists/Tasks/Forms/EditForm.aspx' becomes
                                            // '/Lists/Tasks/Forms/EditForm.aspx'.
                                            allformstrings.AddRange(formlist.ListForms.Select(item => item.Url.Substring(item.Url.IndexOf('/', 1))).ToList());
                                        }
                                        else
                                        {
                                            allformstrings.AddRange(formlist.ListForms.Select(item => item.Id).ToList());
                                        }
                                    }
                                }
                                // Keys that are the same across jobs collapse here, giving one
                                // pass for each distinct form.
                                HashSet<string> allformstrings_distinct = new HashSet<string>(allformstrings);
                                allformstrings = null;
                                foreach (string Name in allformstrings_distinct)
                                {
                                    // Rows are written only while the first list of the group is
                                    // handled, because the loop below walks every list of the
                                    // group on its own. Handling the later lists the same way
                                    // would add the same rows again.
                                    if (listad == listads[0])
                                    {
                                        CompareSourceListForm sourceListForm = new CompareSourceListForm();
                                        ListForm sourceformitem = new ListForm();
                                        // OrderBy on a bool puts false first, so the primary job's
                                        // lists come before the others. This order is needed:
                                        // sourceformitem and sourceListForm are declared outside
                                        // this loop and must be filled by the primary pass before
                                        // any target is compared with them or linked to them.
                                        foreach (Core.Models.DataModels.List m in listads.OrderBy(l => l.JobId != primaryjobid))
                                        {
                                            int formindex = 0;
                                            foreach (SPTreeNodeInformation ak in _agent.nodeInfoList)
                                            {
                                                if (ak.JobId != m.JobId)
                                                {
                                                    continue;
                                                }
                                                // Source rows come only from a primary node, and
                                                // only when the primary job has a list for this key.
                                                if (ak.IsPrimary && !listindex.Equals(-1))
                                                {
                                                    formindex = 0;
                                                    if (_agent._agentType == AgentType.DifferentAgent)
                                                    {
                                                        // The expected URL is '/' + relative URL + '/Forms/'
                                                        // + key + '.aspx'. With RelativeUrl 'Shared
                                                        // Documents' and key 'EditForm' that gives '/Shared
                                                        // Documents/Forms/EditForm.aspx'. A null ListForms
                                                        // gives null.
                                                        sourceformitem = selectedlists[listindex].ListForms?.Where(item => item.Name == Name && item.Url == "/" + ak.RelativeUrl + "/Forms/" + Name + ".aspx").FirstOrDefault();
                                                    }
                                                    else
                                                    {
                                                        sourceformitem = selectedlists[listindex].ListForms?.Where(item => item.Name == Name && item.Url == "/" + ak.RelativeUrl + "/Forms/" + Name + ".aspx").FirstOrDefault();
                                                    }
                                                    if (_agent._agentType == AgentType.DifferentAgent)
                                                    {
                                                        // The ?? -1 turns a null ListForms into the
                                                        // not-found value, so no source row is written in
                                                        // that case.
                                                        formindex = selectedlists[listindex].ListForms?.FindIndex(form => (form.Name == Name && form.Url == "/" + ak.RelativeUrl + "/Forms/" + Name + ".aspx") || (form.Url == "/" + ak.RelativeUrl + "/Forms/" + Name + ".aspx")) ?? -1;
                                                    }
                                                    else
                                                    {
                                                        formindex = selectedlists[listindex].ListForms?.FindIndex(form => (form.Name == Name && form.Url == "/" + ak.RelativeUrl + "/Forms/" + Name + ".aspx") || (form.Url == "/" + ak.RelativeUrl + "/Forms/" + Name + ".aspx")) ?? -1;
                                                    }
                                                    if (!formindex.Equals(-1))
                                                    {
                                                        string sourceitemUrl = "";
                                                        // A root-web list gets '{RootFolder}[{Title}]'. Any
                                                        // other list gets '{ParentWebUrl}/{RootFolder}
                                                        // [{Title}]', for example '/sites/hr/Docs [Docs]'
                                                        // for ParentWebUrl '/sites/hr', RootFolder 'Docs'
                                                        // and Title 'Docs'.
                                                        if (m.ParentWebUrl == "/")
                                                        {
                                                            sourceitemUrl = string.Format("{0}[{1}]", m.RootFolder, m.Title);
                                                        }
                                                        else
                                                        {
                                                            sourceitemUrl = string.Format("{0}/{1} [{2}]", m.ParentWebUrl, m.RootFolder, m.Title);
                                                        }
                                                        sourceListForm.jobId = m.JobId;
                                                        sourceListForm.ListId = m.ID;
                                                        sourceListForm.ListName = m.Title;
                                                        sourceListForm.ListUrl = sourceitemUrl;
                                                        sourceListForm.ListUniqueId = m.uniqueId;
                                                        sourceListForm.ListFormId = sourceformitem.Id;
                                                        sourceListForm.ListFormUniqueId = sourceformitem.uniqueId;
                                                        // The stored form URL drops its first segment the
                                                        // same way the form keys did.
                                                        sourceListForm.ListFormUrl = sourceformitem.Url.Substring(sourceformitem.Url.IndexOf('/', 1));
                                                        sourceListForm.ParentWebUrl = m.ParentWebUrl;
                                                        sourceListForm.ImageUrl = m.ImageUrl;
                                                        context.SourceListForms.Add(sourceListForm);
                                                        // Each row is saved as soon as it is added, so rows
                                                        // written before a later failure stay in the
                                                        // database.
                                                        await context.SaveChangesAsync();
                                                    }
                                                }
                                                // These are reset for each node, while
                                                // sourceformitem and sourceListForm carry over from
                                                // the primary pass.
                                                List<string> profiledifferences = null;
                                                CompareTargetListForm targetListForm = new CompareTargetListForm();
                                                ListForm targetformitem = new ListForm();
                                                // Target rows come only from non-primary nodes. A
                                                // primary node does nothing more past this point.
                                                if (!ak.IsPrimary)
                                                {
                                                    if (_agent._agentType == AgentType.DifferentAgent)
                                                    {
                                                        targetformitem = m.ListForms?.Where(item => item.Name == Name && item.Url == "/" + ak.RelativeUrl + "/Forms/" + Name + ".aspx").FirstOrDefault();
                                                    }
                                                    else
                                                    {
                                                        targetformitem = m.ListForms?.Where(item => item.Name == Name && item.Url == "/" + ak.RelativeUrl + "/Forms/" + Name + ".aspx").FirstOrDefault();
                                                    }
                                                    // Properties are compared only when the reference
                                                    // form exists. Otherwise profiledifferences stays
                                                    // null, and a stored target has no Flag and no
                                                    // Difference text.
                                                    if (!listindex.Equals(-1) && sourceformitem != null)
                                                    {
                                                        ListFormViewModel sourceformviewmodel = new ListFormViewModel(sourceformitem);
                                                        ListFormViewModel targetformviewmodel = new ListFormViewModel(targetformitem);
                                                        // The returned list drives both the Difference text
                                                        // and the Flag set below.
                                                        profiledifferences = sourceformviewmodel.GetDifference(targetformviewmodel);
                                                    }
                                                    // A target row is written only when this job has the
                                                    // form. A form missing from the target job leaves no
                                                    // target row.
                                                    if (targetformitem != null)
                                                    {
                                                        string targetitemUrl = "";
                                                        if (m.ParentWebUrl == "/")
                                                        {
                                                            targetitemUrl = string.Format("{0}[{1}]", m.RootFolder, m.Title);
                                                        }
                                                        else
                                                        {
                                                            targetitemUrl = string.Format("{0}/{1} [{2}]", m.ParentWebUrl, m.RootFolder, m.Title);
                                                        }
                                                        targetListForm.jobId = m.JobId;
                                                        targetListForm.ListId = m.ID;
                                                        targetListForm.ListName = m.Title;
                                                        targetListForm.ListUrl = targetitemUrl;
                                                        targetListForm.ListUniqueId = m.uniqueId;
                                                        targetListForm.ListFormId = targetformitem.Id;
                                                        targetListForm.ListFormUniqueId = targetformitem.uniqueId;
                                                        targetListForm.ListFormUrl = targetformitem.Url.Substring(targetformitem.Url.IndexOf('/', 1));
                                                        targetListForm.ParentWebUrl = m.ParentWebUrl;
                                                        targetListForm.ImageUrl = m.ImageUrl;
                                                        // The link to the source row is set only when a
                                                        // source form was found with a nonzero uniqueId.
                                                        // Otherwise the target row is stored without a link.
                                                        if (sourceformitem != null && sourceformitem.uniqueId != 0)
                                                        {
                                                            targetListForm.SourceListForm = sourceListForm;
                                                        }
                                                        string differences = "";
                                                        if (profiledifferences != null)
                                                        {
                                                            // The differences are joined with commas and the
                                                            // trailing comma is then removed: ['Title','Url']
                                                            // builds 'Title,Url,' and 'Title,Url' is stored. An
                                                            // empty list leaves Difference unset.
                                                            foreach (string diff in profiledifferences)
                                                            {
                                                                differences += diff;
                                                                differences += ",";
                                                            }
                                                        }
                                                        if (differences != "")
                                                        {
                                                            string differenceswithcommaseperated = differences.Substring(0, differences.Length - 1);
                                                            targetListForm.Difference = differenceswithcommaseperated;
                                                        }
                                                        // Flag is 'Different' when at least one difference
                                                        // came back and 'Same' when the list is empty.
                                                        if (profiledifferences != null)
                                                        {
                                                            if (profiledifferences.Count > 0)
                                                            {
                                                                targetListForm.Flag = "Different";
                                                            }
                                                            else
                                                            {
                                                                targetListForm.Flag = "Same";
                                                            }
                                                        }
                                                        context.TargetListForms.Add(targetListForm);
                                                        await context.SaveChangesAsync();
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure anywhere stops the whole pass. Rows already saved are kept, and
                    // the error is logged under the names given here.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ex);
                }
                finally
                {
                    try
                    {
                        // This final save flushes the pending removals when no row was added. If
                        // this save or the registration below throws, the inner finally still
                        // disposes the context and the exception leaves the method.
                        context.SaveChanges();
                        // The ListForms node is registered after the pass whether or not the pass
                        // succeeded, provided the final save does not throw.
                        _agent.dictionarynodes.Add(SPTreeNodeType.ListForms, "Forms");
                    }
                    finally
                    {
                        if (context != null)
                        {
                            context.Dispose();
                        }
                    }
                }
            }
        }
    }
}
