/*
 * Rebuilds the stored list workflow association comparison for one run of the compare tracker.
 * Load empties the source and target association tables and groups the lists of every job by a
 * match key: title and parent web URL, title alone, or list ID. The primary job's list in each
 * group is the baseline. For each association key in a group, it writes a source row for the
 * primary list and a target row for each non-primary list that holds that association; each target
 * row is linked to its source and flagged from GetDifference. Errors in the main work are logged,
 * not rethrown, and a final save, node-type registration and disposal follow in every case.
 */
namespace Pelvera.SPInsight.Compare
{
    #region Namespaces

    using Microsoft.SharePoint.Client;
    using System;
    using System.Data.SqlClient;
    using System.Runtime.CompilerServices;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.SPInsight.Core.Models.ViewModels;
    using Pelvera.Windows.Application.Logging;
    using Pelvera.SPInsight.Core.Compare.ViewModels;
    using System.Data.Entity;

    #endregion

    #region CompareTracker

    public partial class CompareTracker : IDisposable
    {
        #region TrackerClass

        internal partial class ListWorkflowLoader : ITracker, IDisposable
        {
            #region Methods

            #region Load

            /// <summary>
            /// Load all list workflow associations
            /// </summary>
            /// <param name="context"></param>
            public async Task Load(TrackerProcessingContext context)
            {
                // Builds the entity context on the connection string taken from context.Connection. It is
                // disposed in the outermost finally block, whether the load succeeds or fails.
                SharePointContext sharePointContext = new SharePointContext(context.Connection.DBConnectionString.GetConnectionString());

                try
                {
                    // Any exception in the comparison is written to the error log and swallowed.
                    // The finally block then still saves whatever was added before the failure and
                    // registers the node type.
                    try
                    {

                        // RemoveRange only marks the existing rows for deletion. They leave the
                        // database at the first SaveChangesAsync below, or at the final
                        // SaveChanges when no row is added.
                        sharePointContext.SourceListWorkflowAssociations.RemoveRange(sharePointContext.SourceListWorkflowAssociations);
                        sharePointContext.TargetListWorkflowAssociations.RemoveRange(sharePointContext.TargetListWorkflowAssociations);


                        // When no node is primary, FirstOrDefault yields 0, so only lists with
                        // JobId 0 are treated as primary lists.
                        var primaryJobs = context.Connection.nodeInfoList.Where(m => m.IsPrimary);
                        int primaryJobID = primaryJobs.Select(m => m.JobId).FirstOrDefault();

                        #region NewLogic

                        // listItems holds only the primary job's lists, and index below points
                        // into it. retListItems is rebuilt for each match key.
                        List<Pelvera.SPInsight.Core.Models.DataModels.List> listItems = new List<Pelvera.SPInsight.Core.Models.DataModels.List>();
                        List<Pelvera.SPInsight.Core.Models.DataModels.List> retListItems = new List<Pelvera.SPInsight.Core.Models.DataModels.List>();
                        List<ListProperty> listprop = new List<ListProperty>();
                        List<ListProperty> properties;


                        // If compareDataModelList is null, nothing is collected. testProp is then empty and the
                        // method only clears the old rows and registers the node type.
                        if (context.Connection.compareDataModelList != null)
                        {
                            // Under DifferentAgent the key is the title and parent web URL.
                            // Otherwise it is the list ID alone, and Title and Url are left unset.
                            if (context.Connection._agentType == AgentType.DifferentAgent)
                                properties = context.Connection.compareDataModelList.Select(lst => new ListProperty { Title = lst.Title, Url = lst.ParentWebUrl }).ToList();
                            else
                                properties = context.Connection.compareDataModelList.Select(lst => new ListProperty { Id = lst.ID }).ToList();

                            // This removes duplicate keys before matching. With scope 3 under
                            // DifferentAgent only the title must match, otherwise under
                            // DifferentAgent both URL and title; for the same agent the list ID.
                            foreach (ListProperty lstproperty in properties)
                            {

                                // Count is true when an equal key is already in listprop, so each
                                // key is kept once and the first occurrence wins. Example: three
                                // lists titled Tasks, two under /sites/a and one under /sites/b,
                                // keep two keys at other scopes but one key at scope 3.
                                bool Count = false;

                                if (context.Connection._agentType == AgentType.DifferentAgent)
                                {
                                    // Only the first settings entry is read. If _settings is empty
                                    // this throws, and the exception is caught and logged below.
                                    if (context.Connection._settings[0].Scope == 3)
                                        Count = (listprop.Where(m => m.Title == lstproperty.Title).Count() > 0) ? true : false;
                                    else
                                        Count = (listprop.Where(m => m.Url == lstproperty.Url && m.Title == lstproperty.Title).Count() > 0) ? true : false;
                                }
                                else
                                    Count = (listprop.Where(m => m.Id == lstproperty.Id).Count() > 0) ? true : false;

                                if (Count == false)
                                    listprop.Add(lstproperty);
                            }

                            // Only lists of the primary job go into listItems, so a key found only
                            // in other jobs gets index -1 below.
                            listItems.AddRange(context.Connection.compareDataModelList.Where(m => m.JobId == primaryJobID));
                        }

                        // This drops keys that are equal under ListProperty's own equality, on top of the
                        // title or URL checks above.
                        HashSet<ListProperty> testProp = new HashSet<ListProperty>(listprop);
                        listprop = null;
                        foreach (var value in testProp)
                        {

                            // index is the position of the first primary list matching the key, or
                            // -1 when the primary job has no such list. It decides below whether
                            // source rows are written and whether differences are computed.
                            int index = 0;

                            retListItems = new List<Pelvera.SPInsight.Core.Models.DataModels.List>();

                            if (context.Connection._agentType == AgentType.DifferentAgent)
                            {
                                if (context.Connection._settings[0].Scope == 3)
                                    index = listItems.FindIndex(m => m.Title == value.Title);
                                else
                                    index = listItems.FindIndex(m => m.ParentWebUrl == value.Url && m.Title == value.Title);
                            }
                            else
                                index = listItems.FindIndex(m => m.ID == value.Id);

                            // retListItems collects every list with this key across all jobs,
                            // primary and non-primary, in compareDataModelList order.
                            if (context.Connection._agentType == AgentType.DifferentAgent)
                            {
                                if (context.Connection._settings[0].Scope == 3)
                                    retListItems.AddRange(context.Connection.compareDataModelList.Where(m => m.Title == value.Title).ToList());
                                else
                                    retListItems.AddRange(context.Connection.compareDataModelList.Where(m => m.ParentWebUrl == value.Url && m.Title == value.Title).ToList());
                            }
                            else
                                retListItems.AddRange(context.Connection.compareDataModelList.Where(m => m.ID == value.Id).ToList());



                            foreach (Pelvera.SPInsight.Core.Models.DataModels.List item in retListItems)
                            {

                                // Only nodes whose JobId equals the list's job are used, which
                                // ties each list to its tree node.
                                foreach (SPTreeNodeInformation node in context.Connection.nodeInfoList)
                                {

                                    if (item.JobId != node.JobId)
                                        continue;

                                    List<string> workflowAssociationName = new List<string>();

                                    // The association keys are gathered from every list in the
                                    // group, not just the current item. This way an association
                                    // that exists in only one snapshot is still compared. Under
                                    // DifferentAgent the name is the key, otherwise the Id is.
                                    // Lists with a null ListWorkflowAssociations add no keys.
                                    if (item.ListWorkflowAssociations != null)
                                    {
                                        foreach (var workflowassociation in retListItems.Where(l => l.ListWorkflowAssociations != null))
                                        {
                                            if (!(context.Connection._agentType == AgentType.DifferentAgent))
                                                workflowAssociationName.AddRange(workflowassociation.ListWorkflowAssociations.Select(item1 => item1.Id).ToList());
                                            else
                                                workflowAssociationName.AddRange(workflowassociation.ListWorkflowAssociations.Select(item1 => item1.Name).ToList());
                                        }

                                    }

                                    // The HashSet keeps each key once, so an association present
                                    // in both the primary list and a target list is handled once.
                                    // If the current item's own ListWorkflowAssociations is null,
                                    // no key is gathered and nothing is written for it, even when
                                    // other lists in the group have associations.
                                    HashSet<string> testname = new HashSet<string>(workflowAssociationName);
                                    workflowAssociationName = null;

                                    foreach (var name in testname)
                                    {
                                        // Fresh source objects are made for each key, so no values
                                        // from the previous key carry over. sourceWorkflow starts
                                        // as an empty, non-null object and is replaced only in the
                                        // primary branch.
                                        SPInsight.Core.Compare.DataModels.CompareSourceWorkflowAssociation sourceAssociation = new SPInsight.Core.Compare.DataModels.CompareSourceWorkflowAssociation();
                                        Core.Models.DataModels.WorkflowAssociation sourceWorkflow = new Core.Models.DataModels.WorkflowAssociation();
                                        // Only the first list of the group does the work; every
                                        // other item skips here. Rows are therefore written once
                                        // per key, not once per list in the group.
                                        if (item != retListItems[0])
                                            continue;

                                        // OrderBy on a bool puts false before true, so lists of
                                        // the primary job come first and the source row exists
                                        // before any target row. The sort is stable, so the rest
                                        // keep their order. Example: job IDs 7, 3, 7 with primary
                                        // 3 are visited as 3, 7, 7.
                                        foreach (var list in retListItems.OrderBy(l => l.JobId != primaryJobID))
                                        {
                                            foreach (SPTreeNodeInformation node1 in context.Connection.nodeInfoList)
                                            {
                                                if (node1.JobId != list.JobId)
                                                    continue;

                                                // The source association values come from
                                                // listItems[index], the first matching primary list,
                                                // while the list fields below come from the list
                                                // being visited.
                                                if (node1.IsPrimary && index != -1)
                                                {
                                                    int index1 = 0;

                                                    // The ?. yields null when the primary list has no
                                                    // associations, and FirstOrDefault yields null when
                                                    // it lacks this key. In either case sourceWorkflow
                                                    // becomes null.
                                                    if (!(context.Connection._agentType == AgentType.DifferentAgent))
                                                        sourceWorkflow = listItems[index].ListWorkflowAssociations?.Where(item1 => item1.Id == name).FirstOrDefault();
                                                    else
                                                        sourceWorkflow = listItems[index].ListWorkflowAssociations?.Where(item1 => item1.Name == name).FirstOrDefault();

                                                    // The ?? -1 makes a missing association list count
                                                    // as not found. index1 is therefore -1 whenever
                                                    // sourceWorkflow is null, and the source row is then
                                                    // skipped.
                                                    if (!(context.Connection._agentType == AgentType.DifferentAgent))
                                                        index1 = listItems[index].ListWorkflowAssociations?.FindIndex(item1 => item1.Id == name) ?? -1;
                                                    else
                                                        index1 = listItems[index].ListWorkflowAssociations?.FindIndex(item1 => item1.Name == name) ?? -1;

                                                    if (!index1.Equals(-1))
                                                    {
                                                        string webTitle = "";

                                                        // ListUrl is display text. At the root web it is
                                                        // RootFolder followed by [Title] with no space, e.g.
                                                        // Shared Documents[Documents]. Elsewhere the parent
                                                        // URL is prefixed and a space comes before the
                                                        // bracket, e.g. /sites/hr/Shared Documents
                                                        // [Documents].
                                                        if (list.ParentWebUrl == "/")
                                                        {
                                                            webTitle = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                                        }
                                                        else
                                                        {
                                                            webTitle = string.Format("{0}/{1} [{2}]", list.ParentWebUrl, list.RootFolder, list.Title);
                                                        }

                                                        sourceAssociation.jobId = list.JobId;
                                                        sourceAssociation.ListId = list.ID;
                                                        sourceAssociation.ListName = list.Title;
                                                        sourceAssociation.ListUrl = webTitle;
                                                        sourceAssociation.ListUniqueId = list.uniqueId;
                                                        sourceAssociation.WorkflowAssociationId = sourceWorkflow.Id;
                                                        sourceAssociation.WorkflowAssociationUniqueId = sourceWorkflow.uniqueId;
                                                        sourceAssociation.WorkflowAssociationName = sourceWorkflow.Name;
                                                        sourceAssociation.ParentWebUrl = list.ParentWebUrl;
                                                        sourceAssociation.ImageUrl = list.ImageUrl;
                                                        sharePointContext.SourceListWorkflowAssociations.Add(sourceAssociation);
                                                        // This save gives sourceAssociation its generated key before any
                                                        // target row refers to it. It also commits the
                                                        // removals queued above.
                                                        await sharePointContext.SaveChangesAsync();
                                                    }
                                                }

                                                // difference is reset for each node. It stays null
                                                // for the primary node and whenever no source
                                                // workflow is available.
                                                List<string> difference = null;

                                                Core.Compare.DataModels.CompareTargetWorkflowAssociation targetAssociation = new Core.Compare.DataModels.CompareTargetWorkflowAssociation();
                                                Core.Models.DataModels.WorkflowAssociation targetWorkflow = new Core.Models.DataModels.WorkflowAssociation();

                                                // Primary nodes produce no target row; the else
                                                // below moves on to the next node.
                                                if (!node1.IsPrimary)
                                                {
                                                    // targetWorkflow is null when this list has no
                                                    // association with this key.
                                                    if (!(context.Connection._agentType == AgentType.DifferentAgent))
                                                        targetWorkflow = list.ListWorkflowAssociations?.Where(item1 => item1.Id == name).FirstOrDefault();
                                                    else
                                                        targetWorkflow = list.ListWorkflowAssociations?.Where(item1 => item1.Name == name).FirstOrDefault();

                                                    // sourceWorkflow is carried over from the primary branch of an
                                                    // earlier pass, as the primary list is visited
                                                    // before the non-primary ones. When sourceWorkflow is null,
                                                    // difference stays null and the target gets no
                                                    // Flag.
                                                    if (index != -1 && sourceWorkflow != null)
                                                    {
                                                        // Both sides are wrapped in view models and compared
                                                        // by GetDifference. targetWorkflow may be null here
                                                        // when the list lacks this key.
                                                        var source = new Pelvera.SPInsight.Core.Models.ViewModels.WorkflowAssociationViewModel(sourceWorkflow);
                                                        var target = new Pelvera.SPInsight.Core.Models.ViewModels.WorkflowAssociationViewModel(targetWorkflow);
                                                        difference = Pelvera.SPInsight.Core.Models.ViewModels.WorkflowAssociationViewModelExtension.GetDifference(source, target);
                                                    }


                                                    // A list without this association gets no target
                                                    // row, so the association appears only on the source
                                                    // side.
                                                    if (targetWorkflow != null)
                                                    {
                                                        string webTitle = "";

                                                        if (list.ParentWebUrl == "/")
                                                        {
                                                            webTitle = string.Format("{0}[{1}]", list.RootFolder, list.Title);
                                                        }
                                                        else
                                                        {
                                                            webTitle = string.Format("{0}/{1} [{2}]", list.ParentWebUrl, list.RootFolder, list.Title);
                                                        }

                                                        targetAssociation.jobId = list.JobId;
                                                        targetAssociation.ListId = list.ID;
                                                        targetAssociation.ListName = list.Title;
                                                        targetAssociation.ListUrl = webTitle;
                                                        targetAssociation.ListUniqueId = list.uniqueId;
                                                        targetAssociation.WorkflowAssociationId = targetWorkflow.Id;
                                                        targetAssociation.WorkflowAssociationUniqueId = targetWorkflow.uniqueId;
                                                        targetAssociation.WorkflowAssociationName = targetWorkflow.Name;
                                                        targetAssociation.ParentWebUrl = list.ParentWebUrl;
                                                        targetAssociation.ImageUrl = list.ImageUrl;

                                                        if (sourceWorkflow != null)
                                                        {
                                                            // A source link is set only when sourceWorkflow has a non-zero
                                                            // uniqueId.
                                                            if (sourceWorkflow.uniqueId != 0)
                                                            {
                                                                targetAssociation.SourceWorkflowAssociation = sourceAssociation;
                                                            }
                                                        }
                                                        // pretext joins the difference entries with commas,
                                                        // and the trailing comma is then cut off. Example:
                                                        // Name and Enabled give Name,Enabled, and then
                                                        // Name,Enabled. A null or empty difference leaves
                                                        // Difference unset.
                                                        string pretext = "";
                                                        if (difference != null)
                                                        {
                                                            foreach (var item1 in difference)
                                                            {
                                                                pretext += item1 + ",";
                                                            }
                                                        }
                                                        if (pretext != "")
                                                        {
                                                            string result = pretext.Substring(0, pretext.Length - 1);
                                                            targetAssociation.Difference = result;
                                                        }

                                                        // Flag is Different for a non-empty list and Same
                                                        // for an empty one. It stays unset when no
                                                        // comparison ran.
                                                        if (difference != null)
                                                        {
                                                            if (difference.Count > 0)
                                                            {
                                                                targetAssociation.Flag = "Different";
                                                            }
                                                            else
                                                            {
                                                                targetAssociation.Flag = "Same";
                                                            }

                                                        }


                                                        // Each target row is saved as soon as it is built,
                                                        // along with any source row still pending.
                                                        sharePointContext.TargetListWorkflowAssociations.Add(targetAssociation);
                                                        await sharePointContext.SaveChangesAsync();
                                                    }
                                                    else
                                                        continue;
                                                }
                                                else
                                                    continue;

                                            }
                                        }

                                    }
                                }
                            }
                        }

                        #endregion
                    }
                    catch (Exception ex)
                    {
                        // The exception is logged and swallowed, so the caller sees a normal
                        // completion.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ex);
                    }
                }
                finally
                {
                    try
                    {
                        // This save commits anything still pending: the queued removals when no
                        // row was added, or additions made before an exception. An exception here
                        // or from Add is not caught; it reaches the caller after disposal.
                        sharePointContext.SaveChanges();
                        // The workflow association node type is registered on the connection
                        // whether or not the load succeeded.
                        context.Connection.dictionarynodes.Add(SPTreeNodeType.WorkflowAssociation, "Workflow Association");
                    }
                    finally
                    {
                        // The inner finally makes disposal run even if the save or the
                        // registration throws.
                        if (sharePointContext != null)
                        {
                            sharePointContext.Dispose();
                        }
                    }
                }
            }
            #endregion

            #endregion

        }

        #endregion
    }
    #endregion

}
