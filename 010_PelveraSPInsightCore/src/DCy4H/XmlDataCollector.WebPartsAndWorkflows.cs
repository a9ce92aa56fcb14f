/*
 * Reads a collected XML document through an XPathNavigator and turns it into lists of list web
 * parts, web parts, workflows and workflow associations. Each method selects one key node per
 * record (a name or an Id). It then fills every other field with a document-wide XPath query whose
 * predicate matches that key, so fields are found by key value rather than by position next to the
 * key node. Site-level values such as SiteUrl and JID come from paths without predicates and are
 * copied into every record. Each method catches any exception, writes its message to the active
 * error log and returns the records it had built up to that point.
 */
namespace DCy4H
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;
    using System.Xml.XPath;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.Windows.Application.Logging;


    internal partial class XmlDataCollector : IDataCollector
    {
        /// <summary>
        /// Builds one ListWebPart for each WebPartName under a ListWebPart element, in document
        /// order. With no such nodes the loop never runs and an empty list comes back. A null
        /// navigator throws inside the try, so it is logged and the empty list is still returned.
        /// </summary>
        public List<ListWebPart> GetListWebPart(XPathNavigator navigator)
        {
            List<ListWebPart> list = new List<ListWebPart>();
            try
            {
                // Each matched WebPartName node yields exactly one entry, so two elements with the
                // same name yield two entries.
                XPathNodeIterator iterator = navigator.Select("//ListWebPart/WebPartName");
                foreach (XPathNavigator navigator2 in iterator)
                {
                    ListWebPart part1 = new ListWebPart();
                    // The path is absolute and has no predicate, so the value does not depend on
                    // the current web part, and every part from one document gets the same site
                    // URL.
                    part1.SiteUrl = navigator.GetValue("//SiteUrl");
                    part1.WebPartName = navigator2.Value;
                    // The name goes into each predicate below as an XPath string literal, so a
                    // name that contains an apostrophe is matched like any other.
                    var nameLiteral = XPathLiteral(navigator2.Value);
                    // Every lookup below starts again from the document root with the name
                    // predicate instead of reading siblings of navigator2, so each field costs a
                    // search of the whole document.
                    part1.WebPartType = navigator.GetValue("//ListWebPart[WebPartName=" + nameLiteral + "]/WebPartType");
                    // JID is read again for each part but is the same document-wide value each
                    // time; a JID of "42" gives JobId 42 on every part. Convert.ToInt32 throws
                    // FormatException on non-numeric text, which jumps to the catch and drops this
                    // part and all later ones.
                    part1.JobId = Convert.ToInt32(navigator.GetValue("//JID"));
                    part1.Author = navigator.GetValue("//ListWebPart[WebPartName=" + nameLiteral + "]/Author");
                    part1.CharSetName = navigator.GetValue("//ListWebPart[WebPartName=" + nameLiteral + "]/CharSetName");
                    part1.TimeCreated = navigator.GetValue("//ListWebPart[WebPartName=" + nameLiteral + "]/TimeCreated");
                    part1.TimeLastModified = navigator.GetValue("//ListWebPart[WebPartName=" + nameLiteral + "]/TimeLastModified");
                    // A part is added only after all of its lookups succeed, so a failure midway
                    // never leaves a half-filled part in the list.
                    list.Add(part1);
                }
            }
            catch (Exception exception1)
            {
                // Logs the inner exception's message when there is one, otherwise the exception's
                // own. The source is logged as StorageManager, so log searches must use that name
                // rather than this class's name.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetListWebPart", (exception1.InnerException ?? exception1).Message);
            }
            // Returns the parts built before any failure. A caller can tell a partial list from a
            // complete one only through the error log.
            return list;
        }

        /// <summary>
        /// Follows the same pattern as GetListWebPart but for WebPart elements. Site collection URL
        /// and ID are also copied from paths without predicates, and about thirty per-part fields
        /// are read by name.
        /// </summary>
        public List<WebPart> GetWebPart(XPathNavigator navigator)
        {
            List<WebPart> list = new List<WebPart>();
            try
            {
                // Web parts are keyed by name, just as list web parts are in GetListWebPart: the
                // name goes into every predicate below as an XPath string literal, and web parts
                // with the same name get the same looked-up fields.
                XPathNodeIterator iterator = navigator.Select("//WebPart/WebPartName");
                foreach (XPathNavigator navigator2 in iterator)
                {
                    WebPart part1 = new WebPart();
                    // The name is taken straight from the selected node's text, not from a query,
                    // so it always equals the key used in the predicates below.
                    part1.WebPartName = navigator2.Value;
                    part1.SiteUrl = navigator.GetValue("//SiteUrl");
                    part1.SiteCollectionUrl = navigator.GetValue("//SiteCollectionUrl");
                    part1.SiteCollectionID = navigator.GetValue("//SiteCollectionID");
                    // Has the same JID rule as in GetListWebPart: non-numeric text throws here and
                    // ends the loop, keeping only the parts already added.
                    part1.JobId = Convert.ToInt32(navigator.GetValue("//JID"));
                    var nameLiteral = XPathLiteral(navigator2.Value);
                    part1.WebPartTitle = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/WebPartTitle");
                    part1.WebPartType = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/WebPartType");
                    part1.Author = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/Author");
                    part1.CharSetName = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/CharSetName");
                    part1.CheckedOutByUser = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/CheckedOutByUser");
                    part1.CheckedOutDate = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/CheckedOutDate");
                    part1.CheckInComment = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/CheckInComment");
                    part1.CheckOutType = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/CheckOutType");
                    part1.CustomizedPageStatus = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/CustomizedPageStatus");
                    part1.DocumentLibrary = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/DocumentLibrary");
                    part1.EffectiveAuditMask = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/EffectiveAuditMask");
                    part1.EffectiveRawPermissions = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/EffectiveRawPermissions");
                    part1.Generator = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/Generator");
                    part1.IconUrl = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/IconUrl");
                    part1.InDocumentLibrary = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/InDocumentLibrary");
                    part1.Length = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/Length");
                    part1.Level = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/Level");
                    part1.LockedByUser = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/LockedByUser");
                    part1.LockedDate = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/LockedDate");
                    part1.LockExpires = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/LockExpires");
                    part1.LockType = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/LockType");
                    part1.MajorVersion = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/MajorVersion");
                    part1.MinorVersion = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/MinorVersion");
                    part1.ModifiedBy = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/ModifiedBy");
                    part1.ParentFolder = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/ParentFolder");
                    part1.RequiresCheckout = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/RequiresCheckout");
                    part1.ServerRelativeUrl = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/ServerRelativeUrl");
                    part1.TimeCreated = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/TimeCreated");
                    part1.TimeLastModified = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/TimeLastModified");
                    // The Site property is filled from the Web child element, not from an element
                    // called Site.
                    part1.Site = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/Web");
                    part1.Author = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/Author");
                    part1.SizeinKB = navigator.GetValue("//WebPart[WebPartName=" + nameLiteral + "]/SizeinKB");
                    // The part is added only after every lookup has returned.
                    list.Add(part1);
                }
            }
            catch (Exception exception1)
            {
                // Read failures in this method are logged under the name
                // AddBuiltInWebPartToDataBase, so that is the name to look for in the log.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "AddBuiltInWebPartToDataBase", (exception1.InnerException ?? exception1).Message);
            }
            return list;
        }

        /// <summary>
        /// Has no access modifier, so it is private to this class. It builds one Workflow for each
        /// WorkflowName node and looks up its fields by name in the same way the web part readers
        /// do.
        /// </summary>
        List<Workflow> GetWorkflows(XPathNavigator navigator)
        {
            List<Workflow> list = new List<Workflow>();
            try
            {
                XPathNodeIterator iterator = navigator.Select("//Workflow/WorkflowName");
                foreach (XPathNavigator navigator2 in iterator)
                {
                    Workflow workflow1 = new Workflow();
                    workflow1.WorkflowName = navigator2.Value;
                    workflow1.SiteUrl = navigator.GetValue("//SiteUrl");
                    workflow1.SiteCollectionUrl = navigator.GetValue("//SiteCollectionUrl");
                    workflow1.SiteCollectionID = navigator.GetValue("//SiteCollectionID");
                    // A non-numeric JID throws here and is caught by the outer handler, so this
                    // workflow and all later ones are dropped.
                    workflow1.JobId = Convert.ToInt32(navigator.GetValue("//JID"));
                    var nameLiteral = XPathLiteral(navigator2.Value);
                    workflow1.Description = navigator.GetValue("//Workflow[WorkflowName=" + nameLiteral + "]/Description");
                    workflow1.Initiator = navigator.GetValue("//Workflow[WorkflowName=" + nameLiteral + "]/Initiator");
                    workflow1.StartedOn = navigator.GetValue("//Workflow[WorkflowName=" + nameLiteral + "]/StartedOn");
                    workflow1.LastRun = navigator.GetValue("//Workflow[WorkflowName=" + nameLiteral + "]/LastRun");
                    workflow1.HistoryList = navigator.GetValue("//Workflow[WorkflowName=" + nameLiteral + "]/HistoryList");
                    workflow1.LockedState = navigator.GetValue("//Workflow[WorkflowName=" + nameLiteral + "]/LockedState");
                    workflow1.TaskList = navigator.GetValue("//Workflow[WorkflowName=" + nameLiteral + "]/TaskList");
                    workflow1.WorkflowStatus = navigator.GetValue("//Workflow[WorkflowName=" + nameLiteral + "]/WorkflowStatus");
                    // Tasks for the current workflow are gathered inside their own try, so a task
                    // failure is logged as GetWorkflowTasks and the workflow itself is still
                    // added.
                    List<WorkflowTask> list2 = new List<WorkflowTask>();
                    try
                    {
                        // The path starts with //, so although it is evaluated from navigator2 it
                        // searches the whole document. Only the WorkflowName predicate limits it
                        // to this workflow's TaskTitle nodes.
                        XPathNodeIterator iterator2 = navigator2.Select("//Workflow[WorkflowName=" + nameLiteral + "]/WorkFlowTasks/TaskTitle");
                        foreach (XPathNavigator navigator3 in iterator2)
                        {
                            WorkflowTask task1 = new WorkflowTask();
                            task1.TaskTitle = navigator3.Value;
                            // Here the names are concatenated into the path directly.
                            // XPathNavigator.ToString returns the node's Value, so the texts of
                            // navigator2 and navigator3 sit between single quotes. For example,
                            // workflow "Approval" and task "Review" give
                            // //Workflow[WorkflowName='Approval']/WorkFlowTasks[TaskTitle='Review']/DueDate.
                            task1.DueDate = navigator.GetValue("//Workflow[WorkflowName='" + navigator2 + "']/WorkFlowTasks[TaskTitle='" + navigator3 + "']/DueDate");
                            task1.Outcome = navigator.GetValue("//Workflow[WorkflowName='" + navigator2 + "']/WorkFlowTasks[TaskTitle='" + navigator3 + "']/Outcome");
                            task1.TaskAssignedTo = navigator.GetValue("//Workflow[WorkflowName='" + navigator2 + "']/WorkFlowTasks[TaskTitle='" + navigator3 + "']/TaskAssignedTo");
                            task1.TaskStatus = navigator.GetValue("//Workflow[WorkflowName='" + navigator2 + "']/WorkFlowTasks[TaskTitle='" + navigator3 + "']/TaskStatus");
                            list2.Add(task1);
                        }
                    }
                    catch (Exception exception2)
                    {
                        Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetWorkflowTasks", (exception2.InnerException ?? exception2).Message);
                    }
                    // This line is reached even when the task loop failed, because that failure is
                    // caught just above.
                    list.Add(workflow1);
                }
            }
            catch (Exception exception1)
            {
                // Failures outside the task loop end the whole read. Workflows added before the
                // failure are still returned.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetWorkflows", (exception1.InnerException ?? exception1).Message);
            }
            return list;
        }

        /// <summary>
        /// Also private. It builds one WorkflowAssociation for each Id node and uses the Id, not a
        /// name, as the key in every predicate. Unlike the other readers, it copies no site URL or
        /// JID into the records.
        /// </summary>
        List<WorkflowAssociation> GetWorkflowAssociations(XPathNavigator navigator)
        {
            List<WorkflowAssociation> list = new List<WorkflowAssociation>();
            try
            {
                XPathNodeIterator iterator = navigator.Select("//WorkflowAssociation/Id");
                foreach (XPathNavigator navigator2 in iterator)
                {
                    WorkflowAssociation association1 = new WorkflowAssociation();
                    // The Id text goes between single quotes through XPathNavigator.ToString,
                    // which returns the node's Value. For example, an Id node with text 7 gives
                    // //WorkflowAssociation[Id='7']/AllowAsyncManualStart, so the field comes from
                    // the association whose Id child equals 7.
                    association1.AllowAsyncManualStart = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/AllowAsyncManualStart");
                    association1.AllowManual = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/AllowManual");
                    association1.AssociationData = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/AssociationData");
                    association1.Author = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/Author");
                    association1.AutoCleanupDays = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/AutoCleanupDays");
                    association1.AutoStartOnItemChange = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/AutoStartOnItemChange");
                    association1.AutoStartOnItemCreate = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/AutoStartOnItemCreate");
                    association1.BaseId = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/BaseId");
                    association1.BaseTemplate = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/BaseTemplate");
                    association1.CompressInstanceData = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/CompressInstanceData");
                    association1.ContentTypePushDown = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/ContentTypePushDown");
                    association1.Created = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/Created");
                    association1.Enabled = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/Enabled");
                    association1.GloballyEnabled = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/GloballyEnabled");
                    // Id is copied from the selected node itself, so it matches the key used by
                    // the surrounding lookups even when they find nothing.
                    association1.Id = navigator2.Value;
                    association1.InstantiationUrl = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/InstantiationUrl");
                    association1.InternalName = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/InternalName");
                    association1.IsDeclarative = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/IsDeclarative");
                    association1.IsAssociationReadOnly = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/IsAssociationReadOnly");
                    association1.MarkedForDelete = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/MarkedForDelete");
                    association1.ModificationUrl = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/ModificationUrl");
                    association1.Modified = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/Modified");
                    association1.Name = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/Name");
                    association1.PermissionsRequiredForStartWorkflow = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/PermissionsRequiredForStartWorkflow");
                    association1.SiteOverQuota = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/SiteOverQuota");
                    association1.SiteWriteLocked = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/SiteWriteLocked");
                    association1.StatusUrl = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/StatusUrl");
                    association1.TaskListTitle = navigator.GetValue("//WorkflowAssociation[Id='" + navigator2 + "']/TaskListTitle");
                    // The association is added only once all of its fields have been read, so a
                    // failed lookup leaves no half-filled record.
                    list.Add(association1);
                }
            }
            catch (Exception exception1)
            {
                // Logs only the message, under the source StorageManager. The records collected so
                // far are then returned below.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetWorkflowAssociations", (exception1.InnerException ?? exception1).Message);
            }
            // An empty list means either that the document has no WorkflowAssociation Id nodes or
            // that the first record failed. Only the error log tells these two cases apart.
            return list;
        }
    }
}
