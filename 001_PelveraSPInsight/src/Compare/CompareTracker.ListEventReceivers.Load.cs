/*
 * Rebuilds the stored comparison of list event receivers across jobs. It clears the source and
 * target receiver tables, groups the loaded lists of every job into sets of matching lists, and
 * for each receiver key writes a source row from the primary job's list and a target row for each
 * other job's list that has that receiver. Lists are matched by title, plus parent web URL unless
 * the first setting's scope is Web, when agents differ, and by list ID otherwise; receivers are
 * matched by name or by ID in the same way. Each target row gets a comma-joined difference text
 * and a Same/Different flag when a primary receiver exists to compare with. All work shares one
 * context, saves after every added row, and ends with a final save and node registration even
 * after a logged failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Pelvera.SPInsight.Core.Compare.DataModels;
using System.Threading.Tasks;

using System.Data.Entity;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core;
using System.Windows;
using Pelvera.SPInsight.Core.Models.ViewModels;
namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class EventReceiverTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Returns nothing and only logs failures, so a caller learns of an error only through
            /// the log. Rows are saved one at a time as they are built, so a failure midway leaves
            /// the rows saved so far in the tables.
            /// </summary>
            internal async Task LoadListEventReceiversAsync()
            {
                // The context is disposed only after the finally block below has run its last save
                // and registered the node.
                using (SharePointContext context = new SharePointContext(IntoBase.DBConnectionString.GetConnectionString()))
                {
                    // The outer try/finally makes the final save and node registration run even
                    // when the inner catch has logged an exception.
                    try
                    {
                        try
                        {
                            // Removal of every existing source and target row is only staged here.
                            // It reaches the database with the first SaveChangesAsync below, or
                            // with the SaveChanges in the finally block when no row is added or an
                            // error occurs first.
                            context.SourceListEventRecievers.RemoveRange(context.SourceListEventRecievers);
                            context.TargetListEventRecievers.RemoveRange(context.TargetListEventRecievers);
                            // The primary job is the JobId of the first node flagged IsPrimary.
                            // With no such node FirstOrDefault yields 0, and only lists whose
                            // JobId is 0 are then treated as primary.
                            int primaryJobID = (from m in IntoBase.nodeInfoList
                                                where m.IsPrimary
                                                select m.JobId).FirstOrDefault<int>();
                            // Holds only the primary job's lists. pos below indexes into this
                            // collection, so it supplies the source side of every comparison.
                            List<List> respectiveListEventReceievers = new List<List>();
                            // One entry per group of matching lists across all jobs, keyed as
                            // chosen below.
                            List<ListProperty> uniqueLists = new List<ListProperty>();
                            // With no comparison lists both collections stay empty, the group loop
                            // does nothing, and only the finally block's work happens.
                            if (IntoBase.compareDataModelList != null)
                            {
                                IEnumerable<ListProperty> enumerable;
                                // When agents differ, list IDs are not used as the key; lists are
                                // keyed by title and parent web URL instead. Otherwise only the
                                // list ID is copied into the key.
                                if (IntoBase._agentType == AgentType.DifferentAgent)
                                {
                                    enumerable = from lst in IntoBase.compareDataModelList
                                                 select new ListProperty
                                                 {
                                                     Title = lst.Title,
                                                     Url = lst.ParentWebUrl
                                                 };
                                }
                                else
                                {
                                    enumerable = from lst in IntoBase.compareDataModelList
                                                 select new ListProperty
                                                 {
                                                     Id = lst.ID
                                                 };
                                }
                                // De-duplication is a linear scan of the groups kept so far, so
                                // the cost grows with the square of the list count. Example: lists
                                // "Tasks" at /a and "Tasks" at /b form one group under Web scope
                                // but two groups under any other scope.
                                foreach (ListProperty lstproperty in enumerable)
                                {
                                    bool exists = false;
                                    if (IntoBase._agentType == AgentType.DifferentAgent)
                                    {
                                        // At Web scope the parent web URL is ignored, so
                                        // same-titled lists from different webs share one group.
                                        if (IntoBase._settings[0].Scope == (int)ScopeType.Web)
                                        {
                                            exists = uniqueLists.Where(m => m.Title == lstproperty.Title).Count() > 0;
                                        }
                                        else
                                        {
                                            exists = uniqueLists.Where(m => m.Title == lstproperty.Title && m.Url == lstproperty.Url).Count() > 0;
                                        }
                                    }
                                    else
                                    {
                                        // With the same agent, lists with equal IDs from different
                                        // jobs form one group.
                                        exists = uniqueLists.Where(m => m.Id == lstproperty.Id).Count() > 0;
                                    }
                                    if (!exists)
                                    {
                                        uniqueLists.Add(lstproperty);
                                    }
                                }
                                // If several primary-job lists share one key, FindIndex below
                                // always picks the first of them.
                                respectiveListEventReceievers.AddRange(IntoBase.compareDataModelList.Where(m => m.JobId == primaryJobID));
                            }
                            // Built from entries that are already de-duplicated; the loop follows
                            // the set's own enumeration order.
                            HashSet<ListProperty> hashedlists = new HashSet<ListProperty>(uniqueLists);
                            foreach (ListProperty listproperty in hashedlists)
                            {
                                List<List> sourceListEventReceievers = new List<List>();
                                // pos is the index of this group's primary-job list in
                                // respectiveListEventReceievers, or -1 when the primary job has no
                                // such list. With -1 no source row is written and no difference is
                                // computed, but target rows are still added, without a flag or
                                // source link.
                                int pos = 0;
                                if (IntoBase._agentType == AgentType.DifferentAgent)
                                {
                                    if (IntoBase._settings[0].Scope == (int)ScopeType.Web)
                                    {
                                        // The search key matches the one used for grouping above,
                                        // so pos finds the primary list of exactly this group.
                                        pos = respectiveListEventReceievers.FindIndex(m => m.Title == listproperty.Title);
                                    }
                                    else
                                    {
                                        pos = respectiveListEventReceievers.FindIndex(m => m.Title == listproperty.Title && m.ParentWebUrl == listproperty.Url);
                                    }
                                }
                                else
                                {
                                    pos = respectiveListEventReceievers.FindIndex(m => m.ID == listproperty.Id);
                                }
                                // The group collects the list with this key from every job, the
                                // primary one included, taken from the full comparison list.
                                if (IntoBase._agentType == AgentType.DifferentAgent)
                                {
                                    if (IntoBase._settings[0].Scope == (int)ScopeType.Web)
                                    {
                                        sourceListEventReceievers.AddRange(IntoBase.compareDataModelList.Where(m => m.Title == listproperty.Title).ToList());
                                    }
                                    else
                                    {
                                        sourceListEventReceievers.AddRange(IntoBase.compareDataModelList.Where(m => m.Title == listproperty.Title && m.ParentWebUrl == listproperty.Url).ToList());
                                    }
                                }
                                else
                                {
                                    sourceListEventReceievers.AddRange(IntoBase.compareDataModelList.Where(m => m.ID == listproperty.Id).ToList());
                                }
                                // The outer loops walk each list and each node of its job, but the
                                // key loop below proceeds only for the group's first list. The
                                // group's rows are therefore built once for each node whose JobId
                                // equals that first list's job.
                                foreach (List list in sourceListEventReceievers)
                                {
                                    foreach (SPTreeNodeInformation info in IntoBase.nodeInfoList)
                                    {
                                        // Nodes of other jobs are skipped; a list pairs only with
                                        // the node of its own job.
                                        if (list.JobId != info.JobId)
                                        {
                                            continue;
                                        }
                                        List<string> receiverKeys = new List<string>();
                                        // Keys are gathered only when the current list has a
                                        // receiver collection. A group whose first list has none
                                        // therefore yields no keys and writes no rows.
                                        if (list.ListEventReceivers != null)
                                        {
                                            // Keys are gathered from every list in the group, not
                                            // just the current one, so a receiver present only on
                                            // a target list still gets a key and can yield a
                                            // target row. Lists in the group without a receiver
                                            // collection are skipped.
                                            foreach (List item in sourceListEventReceievers.Where(l => l.ListEventReceivers != null))
                                            {
                                                if (IntoBase._agentType == AgentType.DifferentAgent)
                                                {
                                                    // Different agents are matched by receiver name, the
                                                    // same agent by receiver ID, mirroring the list
                                                    // keys.
                                                    receiverKeys.AddRange(item.ListEventReceivers.Select(receiver => receiver.Name).ToList());
                                                }
                                                else
                                                {
                                                    receiverKeys.AddRange(item.ListEventReceivers.Select(receiver => receiver.Id).ToList());
                                                }
                                            }
                                        }
                                        // Duplicates across lists collapse here. Example:
                                        // receivers A and B on the primary list and B and C on
                                        // another list give the keys A, B and C, so each receiver
                                        // is handled once per group.
                                        HashSet<string> uniqueReceiverKeys = new HashSet<string>(receiverKeys);
                                        foreach (string receiverKey in uniqueReceiverKeys)
                                        {
                                            // Reference comparison with element 0 lets only the
                                            // group's first list run the per-key work.
                                            if (list != sourceListEventReceievers[0])
                                            {
                                                continue;
                                            }
                                            // A fresh source row per key. Target rows for this key
                                            // link to this instance, so it is created before the
                                            // target loop.
                                            CompareSourceListEventReciever sourceListEventReceiver = new CompareSourceListEventReciever();
                                            EventReceiver listEventReceiver = null;
                                            // Lists without a receiver collection are left out.
                                            // OrderByDescending on a bool sorts true before false,
                                            // which puts primary-job lists first.
                                            foreach (List targetList in sourceListEventReceievers.Where(l => l.ListEventReceivers != null).OrderByDescending(l => l.JobId == primaryJobID))
                                            {
                                                foreach (SPTreeNodeInformation node in IntoBase.nodeInfoList)
                                                {
                                                    if (node.JobId != targetList.JobId)
                                                    {
                                                        continue;
                                                    }
                                                    // The source row is filled and saved only when the
                                                    // primary job is reached and holds a matching list.
                                                    // Lists of the primary job are visited first, so
                                                    // listEventReceiver is set here before any target
                                                    // in the same group is compared.
                                                    if (node.IsPrimary && !pos.Equals(-1))
                                                    {
                                                        // targetPosition only confirms that the primary list
                                                        // holds the key. The receiver itself lands in
                                                        // listEventReceiver, which stays null when the key
                                                        // is absent.
                                                        int targetPosition = 0;
                                                        if (IntoBase._agentType == AgentType.DifferentAgent)
                                                        {
                                                            // The receiver is always read from the group's list
                                                            // at pos, not from targetList, even though the row's
                                                            // list fields below come from targetList.
                                                            listEventReceiver = respectiveListEventReceievers[pos].ListEventReceivers.Where(item => item.Name == receiverKey).FirstOrDefault();
                                                        }
                                                        else
                                                        {
                                                            listEventReceiver = respectiveListEventReceievers[pos].ListEventReceivers.Where(item => item.Id == receiverKey).FirstOrDefault();
                                                        }
                                                        if (IntoBase._agentType == AgentType.DifferentAgent)
                                                        {
                                                            targetPosition = respectiveListEventReceievers[pos].ListEventReceivers.FindIndex(item => item.Name == receiverKey);
                                                        }
                                                        else
                                                        {
                                                            targetPosition = respectiveListEventReceievers[pos].ListEventReceivers.FindIndex(item => item.Id == receiverKey);
                                                        }
                                                        if (!targetPosition.Equals(-1))
                                                        {
                                                            // For a root web ("/") the result is
                                                            // RootFolder[Title], e.g. "Docs[Documents]".
                                                            // Otherwise it is ParentWebUrl/RootFolder [Title]
                                                            // with a space before the bracket, e.g.
                                                            // "/sites/hr/Docs [Documents]".
                                                            string sourceUrl = "";
                                                            if (targetList.ParentWebUrl == "/")
                                                            {
                                                                sourceUrl = string.Format("{0}[{1}]", targetList.RootFolder, targetList.Title);
                                                            }
                                                            else
                                                            {
                                                                sourceUrl = string.Format("{0}/{1} [{2}]", targetList.ParentWebUrl, targetList.RootFolder, targetList.Title);
                                                            }
                                                            // List fields come from the list being visited,
                                                            // receiver fields from the receiver found on the
                                                            // primary list.
                                                            sourceListEventReceiver.jobId = targetList.JobId;
                                                            sourceListEventReceiver.ListId = targetList.ID;
                                                            sourceListEventReceiver.ListName = targetList.Title;
                                                            sourceListEventReceiver.ListUrl = sourceUrl;
                                                            sourceListEventReceiver.ListUniqueId = targetList.uniqueId;
                                                            sourceListEventReceiver.ListEventRecieverId = listEventReceiver.Id;
                                                            sourceListEventReceiver.ListEventRecieverUniqueId = listEventReceiver.uniqueId;
                                                            sourceListEventReceiver.ListEventRecieverName = listEventReceiver.Name;
                                                            sourceListEventReceiver.ParentWebUrl = targetList.ParentWebUrl;
                                                            sourceListEventReceiver.ImageUrl = targetList.ImageUrl;
                                                            // Saved at once, so the source row is in the
                                                            // database before any target row of the same key
                                                            // refers to it. The first such save also commits the
                                                            // staged deletions.
                                                            context.SourceListEventRecievers.Add(sourceListEventReceiver);
                                                            await context.SaveChangesAsync();
                                                        }
                                                    }
                                                    // difference stays null when there is no primary
                                                    // receiver to compare with. A null difference leaves
                                                    // both Difference and Flag unset on the target row.
                                                    List<string> difference = null;
                                                    CompareTargetListEventReciever targetListEventReceiver = new CompareTargetListEventReciever();
                                                    EventReceiver targetEventReceiver = new EventReceiver();
                                                    // Primary-job nodes only supply the source side and
                                                    // never produce a target row.
                                                    if (node.IsPrimary)
                                                    {
                                                        continue;
                                                    }
                                                    if (IntoBase._agentType == AgentType.DifferentAgent)
                                                    {
                                                        // Looks the key up on this job's own list; the
                                                        // result is null when this job's list lacks the
                                                        // receiver.
                                                        targetEventReceiver = targetList.ListEventReceivers.Where(item => item.Name == receiverKey).FirstOrDefault();
                                                    }
                                                    else
                                                    {
                                                        targetEventReceiver = targetList.ListEventReceivers.Where(item => item.Id == receiverKey).FirstOrDefault();
                                                    }
                                                    // The comparison runs only when the primary list
                                                    // holds the same receiver. GetDifference returns a
                                                    // list of strings, which are joined into the row
                                                    // below.
                                                    if (!pos.Equals(-1) && listEventReceiver != null)
                                                    {
                                                        EventReceiverViewModel sourceModel = new EventReceiverViewModel(listEventReceiver);
                                                        EventReceiverViewModel targetModel = new EventReceiverViewModel(targetEventReceiver);
                                                        difference = EventReceiverViewModelExtension.GetDifference(sourceModel, targetModel);
                                                    }
                                                    // A receiver that is on the primary list but missing
                                                    // here gets no target row; only its source row
                                                    // records it.
                                                    if (targetEventReceiver == null)
                                                    {
                                                        continue;
                                                    }
                                                    // Built by the same rule as the source URL above.
                                                    string targetUrl = "";
                                                    if (targetList.ParentWebUrl == "/")
                                                    {
                                                        targetUrl = string.Format("{0}[{1}]", targetList.RootFolder, targetList.Title);
                                                    }
                                                    else
                                                    {
                                                        targetUrl = string.Format("{0}/{1} [{2}]", targetList.ParentWebUrl, targetList.RootFolder, targetList.Title);
                                                    }
                                                    targetListEventReceiver.jobId = targetList.JobId;
                                                    targetListEventReceiver.ListId = targetList.ID;
                                                    targetListEventReceiver.ListName = targetList.Title;
                                                    targetListEventReceiver.ListUrl = targetUrl;
                                                    targetListEventReceiver.ListUniqueId = targetList.uniqueId;
                                                    targetListEventReceiver.ListEventRecieverId = targetEventReceiver.Id;
                                                    targetListEventReceiver.ListEventRecieverUniqueId = targetEventReceiver.uniqueId;
                                                    targetListEventReceiver.ListEventRecieverName = targetEventReceiver.Name;
                                                    targetListEventReceiver.ParentWebUrl = targetList.ParentWebUrl;
                                                    targetListEventReceiver.ImageUrl = targetList.ImageUrl;
                                                    // The row links to the source row only when a
                                                    // primary receiver was found and its uniqueId is
                                                    // non-zero. Otherwise the target row is saved
                                                    // without a source.
                                                    if (listEventReceiver != null && listEventReceiver.uniqueId != 0)
                                                    {
                                                        targetListEventReceiver.SourceListEventReciever = sourceListEventReceiver;
                                                    }
                                                    // Example: differences "Sequence" and "Assembly"
                                                    // build "Sequence,Assembly," and the trailing comma
                                                    // is cut, giving "Sequence,Assembly". An empty list
                                                    // leaves str empty, so Difference stays unset.
                                                    string str = "";
                                                    if (difference != null)
                                                    {
                                                        foreach (string difflist in difference)
                                                        {
                                                            str = str + difflist + ",";
                                                        }
                                                    }
                                                    if (str != "")
                                                    {
                                                        string differences = str.Substring(0, str.Length - 1);
                                                        targetListEventReceiver.Difference = differences;
                                                    }
                                                    // An empty list means no differing entries were
                                                    // returned, so the flag is Same; any entry makes it
                                                    // Different.
                                                    if (difference != null)
                                                    {
                                                        if (difference.Count > 0)
                                                        {
                                                            targetListEventReceiver.Flag = "Different";
                                                        }
                                                        else
                                                        {
                                                            targetListEventReceiver.Flag = "Same";
                                                        }
                                                    }
                                                    // Each target row is saved on its own, so rows saved
                                                    // before a later exception remain stored.
                                                    context.TargetListEventRecievers.Add(targetListEventReceiver);
                                                    await context.SaveChangesAsync();
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any exception from the load is logged here and swallowed, and the
                            // method then completes normally.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ex);
                        }
                    }
                    finally
                    {
                        // Runs after success or a logged failure and commits anything still
                        // pending, such as the staged deletions when no row was added.
                        context.SaveChanges();
                        // Registers the event-receiver node after every load, whether or not the
                        // load succeeded.
                        IntoBase.dictionarynodes.Add(SPTreeNodeType.EventReceiver, "Event receivers");
                    }
                }
            }
        }
    }
}
