/*
 * Wraps a WorkflowAssociation data model in a flat set of string properties labelled with
 * DisplayName attributes, and compares two such wrappers property by property. The constructor
 * copies 27 values once, so later changes to the data model are not reflected. GetDifference
 * returns readable labels for the properties whose values differ, in a fixed order, and limits the
 * check to the property names in the shared static listWorkflowsSelectedProperties when that list
 * is set. GetLiveDifference ignores that list and always checks every property except the three
 * URL ones.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// One instance per workflow association. Every property is a string, so every comparison below
    /// is an ordinal, case-sensitive string comparison: two nulls are equal, and null against ""
    /// counts as a difference.
    /// </summary>
    public class WorkflowAssociationViewModel
    {
        /// <summary>
        /// Shared by every caller of GetDifference. When null, all 27 properties are compared. When
        /// set, only properties whose exact C# property name appears in it are compared, for
        /// example "BaseId" and not "Base ID". Because it is public and static, a value set here
        /// stays in force for all later comparisons until it is replaced or reset to null.
        /// </summary>
        public static List<string> listWorkflowsSelectedProperties = null;
        /// <summary>
        /// Copies each value from the data model once. If workflow is null, the first read (Name)
        /// throws, the exception is caught and logged, and every property stays null. If a later
        /// read throws, the properties assigned before it keep their values and the rest stay null.
        /// </summary>
        public WorkflowAssociationViewModel(WorkflowAssociation workflow)
        {
            try
            {
                #region Properties
                Name = workflow.Name;
                AllowAsyncManualStart = workflow.AllowAsyncManualStart;
                AllowManual = workflow.AllowManual;
                AssociationData = workflow.AssociationData;
                Author = workflow.Author;
                // Held as text, so "30" and "030" count as different values when two view models
                // are compared.
                AutoCleanupDays = workflow.AutoCleanupDays;
                AutoStartOnItemChange = workflow.AutoStartOnItemChange;
                AutoStartOnItemCreate = workflow.AutoStartOnItemCreate;
                BaseId = workflow.BaseId;
                BaseTemplate = workflow.BaseTemplate;
                CompressInstanceData = workflow.CompressInstanceData;
                ContentTypePushDown = workflow.ContentTypePushDown;
                Created = workflow.Created;
                Enabled = workflow.Enabled;
                GloballyEnabled = workflow.GloballyEnabled;
                InstantiationUrl = workflow.InstantiationUrl;
                InternalName = workflow.InternalName;
                IsAssociationReadOnly = workflow.IsAssociationReadOnly;
                IsDeclarative = workflow.IsDeclarative;
                MarkedForDelete = workflow.MarkedForDelete;
                ModificationUrl = workflow.ModificationUrl;
                Modified = workflow.Modified;
                PermissionsRequiredForStartWorkflow = workflow.PermissionsRequiredForStartWorkflow;
                SiteOverQuota = workflow.SiteOverQuota;
                SiteWriteLocked = workflow.SiteWriteLocked;
                StatusUrl = workflow.StatusUrl;
                TaskListTitle = workflow.TaskListTitle;
                #endregion
            }
            catch (Exception ex)
            {
                // The exception is logged and swallowed, so the caller always receives an object,
                // possibly only partly filled. Both identifying strings passed to the log are the
                // type name.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WorkflowAssociationViewModel", "WorkflowAssociationViewModel", ex);
            }
            
        }


        #region Properties
        /// <summary>
        /// Name has no DisplayName attribute, so a display that reads DisplayName falls back to the
        /// property name. GetDifference reports it under the label "Name".
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// The labels that GetDifference and GetLiveDifference add are separate literal strings and
        /// are not read from these attributes. Editing a DisplayName here therefore does not change
        /// the difference labels, and the reverse is also true.
        /// </summary>
        [DisplayName("Allow async manual start")]
        public string AllowAsyncManualStart { get; set; }

        [DisplayName("Allow manual")]
        public string AllowManual { get; set; }

        [DisplayName("Association data")]
        public string AssociationData { get; set; }

        public string Author { get; set; }

        [DisplayName("Auto cleanup days")]
        public string AutoCleanupDays { get; set; }

        [DisplayName("Auto start on item change")]
        public string AutoStartOnItemChange { get; set; }

        [DisplayName("Auto start on item create")]
        public string AutoStartOnItemCreate { get; set; }

        [DisplayName("Base ID")]
        public string BaseId { get; set; }

        [DisplayName("Base template")]
        public string BaseTemplate { get; set; }

        [DisplayName("Compress instance data")]
        public string CompressInstanceData { get; set; }

        [DisplayName("Content type push down")]
        public string ContentTypePushDown { get; set; }

        /// <summary>
        /// Dates are compared as text, so the same moment written in two different formats counts
        /// as a difference.
        /// </summary>
        public string Created { get; set; }

        public string Enabled { get; set; }

        [DisplayName("Globally enabled")]
        public string GloballyEnabled { get; set; }

        /// <summary>
        /// InstantiationUrl, ModificationUrl and StatusUrl are the three properties that
        /// GetLiveDifference skips. GetDifference still compares them.
        /// </summary>
        [DisplayName("Instantiation URL")]
        public string InstantiationUrl { get; set; }

        [DisplayName("Internal Name")]
        public string InternalName { get; set; }

        [DisplayName("Is Declarative")]
        public string IsDeclarative { get; set; }

        [DisplayName("Is association ReadOnly")]
        public string IsAssociationReadOnly { get; set; }

        [DisplayName("Marked for delete")]
        public string MarkedForDelete { get; set; }

        [DisplayName("Modification url")]
        public string ModificationUrl { get; set; }

        public string Modified { get; set; }

        [DisplayName("Permissions required for start Workflow")]
        public string PermissionsRequiredForStartWorkflow { get; set; }

        [DisplayName("Site over quota")]
        public string SiteOverQuota { get; set; }

        [DisplayName("Site write locked")]
        public string SiteWriteLocked { get; set; }

        [DisplayName("Status URL")]
        public string StatusUrl { get; set; }

        [DisplayName("Task list Title")]
        public string TaskListTitle { get; set; }

        #endregion
    }

    /// <summary>
    /// Extension methods that diff two view models. Neither argument is null-checked, so a null
    /// origin or destination throws NullReferenceException at the first property read that actually
    /// runs, and nothing here catches it.
    /// </summary>
    public static class WorkflowAssociationViewModelExtension
    {
        /// <summary>
        /// Callback signature that takes one WorkflowAssociationViewModel and returns nothing.
        /// </summary>
        public delegate void WorkflowAssociationViewModelExtensionCallback(WorkflowAssociationViewModel WorkflowAssociationSource);

        /// <summary>
        /// Compares the Origin to destination.
        /// </summary>
        /// <param name="WorkflowAssociationOrigin">The Working  WorkflowAssociation.</param>
        /// <param name="WorkflowAssociationDestination">The given WorkflowAssociation.</param>
        public static List<string> GetDifference(this WorkflowAssociationViewModel WorkflowAssociationOrigin, WorkflowAssociationViewModel WorkflowAssociationDestination)
        {
            // A fresh list is built on each call and returned even when empty, so callers get an
            // empty list rather than null when nothing differs.
            List<string> list = new List<string>();
            // The static reference is read once into a local, so every check in this call uses the
            // same list even if the field is reassigned meanwhile. The list's contents are still
            // read live.
            List<string> listWorkflowsSelectedProperties = WorkflowAssociationViewModel.listWorkflowsSelectedProperties;
            // Null means no selection, so every property is compared. A non-null but empty list
            // means nothing is compared and the result is empty. Example: with the list {"Author",
            // "Name"}, origin Author "a", destination Author "b" and equal names, the result is
            // ["Author"] even if every URL differs.
            if (listWorkflowsSelectedProperties != null)
            {
                // Contains on List<string> matches ordinally and case-sensitively. The strings
                // "allowasyncmanualstart" or "Allow async manual start" would not select this
                // property, and names in the list that match no property are ignored.
                if (listWorkflowsSelectedProperties.Contains("AllowAsyncManualStart"))
                {
                    if (WorkflowAssociationOrigin.AllowAsyncManualStart != WorkflowAssociationDestination.AllowAsyncManualStart)
                        list.Add("Allow async manual start");
                }
                if (listWorkflowsSelectedProperties.Contains("AllowManual"))
                {
                    if (WorkflowAssociationOrigin.AllowManual != WorkflowAssociationDestination.AllowManual)
                        list.Add("Allow manual");
                }
                if (listWorkflowsSelectedProperties.Contains("AssociationData"))
                {
                    if (WorkflowAssociationOrigin.AssociationData != WorkflowAssociationDestination.AssociationData)
                        list.Add("Association data");
                }
                if (listWorkflowsSelectedProperties.Contains("Author"))
                {
                    if (WorkflowAssociationOrigin.Author != WorkflowAssociationDestination.Author)
                        list.Add("Author");
                }
                if (listWorkflowsSelectedProperties.Contains("AutoCleanupDays"))
                {
                    if (WorkflowAssociationOrigin.AutoCleanupDays != WorkflowAssociationDestination.AutoCleanupDays)
                        list.Add("Auto cleanup days");
                }
                if (listWorkflowsSelectedProperties.Contains("AutoStartOnItemChange"))
                {
                    if (WorkflowAssociationOrigin.AutoStartOnItemChange != WorkflowAssociationDestination.AutoStartOnItemChange)
                        list.Add("Auto start on item change");
                }
                if (listWorkflowsSelectedProperties.Contains("AutoStartOnItemCreate"))
                {
                    if (WorkflowAssociationOrigin.AutoStartOnItemCreate != WorkflowAssociationDestination.AutoStartOnItemCreate)
                        list.Add("Auto start on item create");
                }
                if (listWorkflowsSelectedProperties.Contains("BaseId"))
                {
                    if (WorkflowAssociationOrigin.BaseId != WorkflowAssociationDestination.BaseId)
                        list.Add("Base ID");
                }
                if (listWorkflowsSelectedProperties.Contains("BaseTemplate"))
                {
                    if (WorkflowAssociationOrigin.BaseTemplate != WorkflowAssociationDestination.BaseTemplate)
                        list.Add("Base template");
                }
                if (listWorkflowsSelectedProperties.Contains("CompressInstanceData"))
                {
                    if (WorkflowAssociationOrigin.CompressInstanceData != WorkflowAssociationDestination.CompressInstanceData)
                        list.Add("Compress instance data");
                }
                if (listWorkflowsSelectedProperties.Contains("ContentTypePushDown"))
                {
                    if (WorkflowAssociationOrigin.ContentTypePushDown != WorkflowAssociationDestination.ContentTypePushDown)
                        list.Add("Content type push down");
                }
                if (listWorkflowsSelectedProperties.Contains("Created"))
                {
                    if (WorkflowAssociationOrigin.Created != WorkflowAssociationDestination.Created)
                        list.Add("Created");
                }

                if (listWorkflowsSelectedProperties.Contains("Enabled"))
                {
                    if (WorkflowAssociationOrigin.Enabled != WorkflowAssociationDestination.Enabled)
                        list.Add("Enabled");
                }
                if (listWorkflowsSelectedProperties.Contains("GloballyEnabled"))
                {
                    if (WorkflowAssociationOrigin.GloballyEnabled != WorkflowAssociationDestination.GloballyEnabled)
                        list.Add("Globally enabled");
                }

                if (listWorkflowsSelectedProperties.Contains("InstantiationUrl"))
                {
                    if (WorkflowAssociationOrigin.InstantiationUrl != WorkflowAssociationDestination.InstantiationUrl)
                        list.Add("Instantiation URL");
                }
                if (listWorkflowsSelectedProperties.Contains("InternalName"))
                {
                    if (WorkflowAssociationOrigin.InternalName != WorkflowAssociationDestination.InternalName)
                        list.Add("Internal Name");
                }
                if (listWorkflowsSelectedProperties.Contains("IsAssociationReadOnly"))
                {
                    if (WorkflowAssociationOrigin.IsAssociationReadOnly != WorkflowAssociationDestination.IsAssociationReadOnly)
                        list.Add("Is association ReadOnly");
                }
                if (listWorkflowsSelectedProperties.Contains("IsDeclarative"))
                {
                    if (WorkflowAssociationOrigin.IsDeclarative != WorkflowAssociationDestination.IsDeclarative)
                        list.Add("Is Declarative");
                }
                if (listWorkflowsSelectedProperties.Contains("MarkedForDelete"))
                {
                    if (WorkflowAssociationOrigin.MarkedForDelete != WorkflowAssociationDestination.MarkedForDelete)
                        list.Add("Marked for delete");
                }
                if (listWorkflowsSelectedProperties.Contains("ModificationUrl"))
                {
                    if (WorkflowAssociationOrigin.ModificationUrl != WorkflowAssociationDestination.ModificationUrl)
                        list.Add("Modification URL");
                }
                if (listWorkflowsSelectedProperties.Contains("Modified"))
                {
                    if (WorkflowAssociationOrigin.Modified != WorkflowAssociationDestination.Modified)
                        list.Add("Modified");
                }
                // Name is checked here, after Modified, rather than first. Labels appear in this
                // fixed check order, not in the order of the selection list, so "Name" follows
                // "Modified" in the result when both differ.
                if (listWorkflowsSelectedProperties.Contains("Name"))
                {
                    if (WorkflowAssociationOrigin.Name != WorkflowAssociationDestination.Name)
                        list.Add("Name");
                }
                if (listWorkflowsSelectedProperties.Contains("PermissionsRequiredForStartWorkflow"))
                {
                    if (WorkflowAssociationOrigin.PermissionsRequiredForStartWorkflow != WorkflowAssociationDestination.PermissionsRequiredForStartWorkflow)
                        list.Add("Permissions required for start Workflow");
                }
                if (listWorkflowsSelectedProperties.Contains("SiteOverQuota"))
                {
                    if (WorkflowAssociationOrigin.SiteOverQuota != WorkflowAssociationDestination.SiteOverQuota)
                        list.Add("Site over quota");
                }
                if (listWorkflowsSelectedProperties.Contains("SiteWriteLocked"))
                {
                    if (WorkflowAssociationOrigin.SiteWriteLocked != WorkflowAssociationDestination.SiteWriteLocked)
                        list.Add("Site write locked");
                }
                if (listWorkflowsSelectedProperties.Contains("StatusUrl"))
                {
                    if (WorkflowAssociationOrigin.StatusUrl != WorkflowAssociationDestination.StatusUrl)
                        list.Add("Status URL");
                }
                if (listWorkflowsSelectedProperties.Contains("TaskListTitle"))
                {
                    if (WorkflowAssociationOrigin.TaskListTitle != WorkflowAssociationDestination.TaskListTitle)
                        list.Add("Task list Title");
                }
            }
            else
            {
                // With no selection list, the same 27 checks run unconditionally, with the same
                // order and labels as the selected branch. A null list therefore gives the same
                // result as a list naming all 27 properties.
                if (WorkflowAssociationOrigin.AllowAsyncManualStart != WorkflowAssociationDestination.AllowAsyncManualStart)
                    list.Add("Allow async manual start");
                if (WorkflowAssociationOrigin.AllowManual != WorkflowAssociationDestination.AllowManual)
                    list.Add("Allow manual");
                if (WorkflowAssociationOrigin.AssociationData != WorkflowAssociationDestination.AssociationData)
                    list.Add("Association data");
                if (WorkflowAssociationOrigin.Author != WorkflowAssociationDestination.Author)
                    list.Add("Author");
                if (WorkflowAssociationOrigin.AutoCleanupDays != WorkflowAssociationDestination.AutoCleanupDays)
                    list.Add("Auto cleanup days");
                if (WorkflowAssociationOrigin.AutoStartOnItemChange != WorkflowAssociationDestination.AutoStartOnItemChange)
                    list.Add("Auto start on item change");
                if (WorkflowAssociationOrigin.AutoStartOnItemCreate != WorkflowAssociationDestination.AutoStartOnItemCreate)
                    list.Add("Auto start on item create");
                if (WorkflowAssociationOrigin.BaseId != WorkflowAssociationDestination.BaseId)
                    list.Add("Base ID");
                if (WorkflowAssociationOrigin.BaseTemplate != WorkflowAssociationDestination.BaseTemplate)
                    list.Add("Base template");
                if (WorkflowAssociationOrigin.CompressInstanceData != WorkflowAssociationDestination.CompressInstanceData)
                    list.Add("Compress instance data");
                if (WorkflowAssociationOrigin.ContentTypePushDown != WorkflowAssociationDestination.ContentTypePushDown)
                    list.Add("Content type push down");
                if (WorkflowAssociationOrigin.Created != WorkflowAssociationDestination.Created)
                    list.Add("Created");
                if (WorkflowAssociationOrigin.Enabled != WorkflowAssociationDestination.Enabled)
                    list.Add("Enabled");
                if (WorkflowAssociationOrigin.GloballyEnabled != WorkflowAssociationDestination.GloballyEnabled)
                    list.Add("Globally enabled");
                if (WorkflowAssociationOrigin.InstantiationUrl != WorkflowAssociationDestination.InstantiationUrl)
                    list.Add("Instantiation URL");
                if (WorkflowAssociationOrigin.InternalName != WorkflowAssociationDestination.InternalName)
                    list.Add("Internal Name");
                if (WorkflowAssociationOrigin.IsAssociationReadOnly != WorkflowAssociationDestination.IsAssociationReadOnly)
                    list.Add("Is association ReadOnly");
                if (WorkflowAssociationOrigin.IsDeclarative != WorkflowAssociationDestination.IsDeclarative)
                    list.Add("Is Declarative");
                if (WorkflowAssociationOrigin.MarkedForDelete != WorkflowAssociationDestination.MarkedForDelete)
                    list.Add("Marked for delete");
                if (WorkflowAssociationOrigin.ModificationUrl != WorkflowAssociationDestination.ModificationUrl)
                    list.Add("Modification URL");
                if (WorkflowAssociationOrigin.Modified != WorkflowAssociationDestination.Modified)
                    list.Add("Modified");
                if (WorkflowAssociationOrigin.Name != WorkflowAssociationDestination.Name)
                    list.Add("Name");
                if (WorkflowAssociationOrigin.PermissionsRequiredForStartWorkflow != WorkflowAssociationDestination.PermissionsRequiredForStartWorkflow)
                    list.Add("Permissions required for start Workflow");
                if (WorkflowAssociationOrigin.SiteOverQuota != WorkflowAssociationDestination.SiteOverQuota)
                    list.Add("Site over quota");
                if (WorkflowAssociationOrigin.SiteWriteLocked != WorkflowAssociationDestination.SiteWriteLocked)
                    list.Add("Site write locked");
                if (WorkflowAssociationOrigin.StatusUrl != WorkflowAssociationDestination.StatusUrl)
                    list.Add("Status URL");
                if (WorkflowAssociationOrigin.TaskListTitle != WorkflowAssociationDestination.TaskListTitle)
                    list.Add("Task list Title");

            }
            // Holds at most 27 labels, each at most once, because every property is checked once.
            return list;
        }
        /// <summary>
        /// Compares the Origin to destination, leaving out the URL properties.
        /// </summary>
        /// <param name="WorkflowAssociationOrigin">The Working  WorkflowAssociation.</param>
        /// <param name="WorkflowAssociationDestination">The given WorkflowAssociation.</param>
        public static List<string> GetLiveDifference(this WorkflowAssociationViewModel WorkflowAssociationOrigin, WorkflowAssociationViewModel WorkflowAssociationDestination)
        {
            // Ignores listWorkflowsSelectedProperties and always checks 24 properties: all of them
            // except InstantiationUrl, ModificationUrl and StatusUrl. Example: two view models
            // that differ only in StatusUrl give ["Status URL"] from GetDifference with no
            // selection list, but an empty list here.
            List<string> list = new List<string>();
            if (WorkflowAssociationOrigin.AllowAsyncManualStart != WorkflowAssociationDestination.AllowAsyncManualStart)
                list.Add("Allow async manual start");
            if (WorkflowAssociationOrigin.AllowManual != WorkflowAssociationDestination.AllowManual)
                list.Add("Allow manual");
            if (WorkflowAssociationOrigin.AssociationData != WorkflowAssociationDestination.AssociationData)
                list.Add("Association data");
            if (WorkflowAssociationOrigin.Author != WorkflowAssociationDestination.Author)
                list.Add("Author");
            if (WorkflowAssociationOrigin.AutoCleanupDays != WorkflowAssociationDestination.AutoCleanupDays)
                list.Add("Auto cleanup days");
            if (WorkflowAssociationOrigin.AutoStartOnItemChange != WorkflowAssociationDestination.AutoStartOnItemChange)
                list.Add("Auto start on item change");
            if (WorkflowAssociationOrigin.AutoStartOnItemCreate != WorkflowAssociationDestination.AutoStartOnItemCreate)
                list.Add("Auto start on item create");
            if (WorkflowAssociationOrigin.BaseId != WorkflowAssociationDestination.BaseId)
                list.Add("Base ID");
            if (WorkflowAssociationOrigin.BaseTemplate != WorkflowAssociationDestination.BaseTemplate)
                list.Add("Base template");
            if (WorkflowAssociationOrigin.CompressInstanceData != WorkflowAssociationDestination.CompressInstanceData)
                list.Add("Compress instance data");
            if (WorkflowAssociationOrigin.ContentTypePushDown != WorkflowAssociationDestination.ContentTypePushDown)
                list.Add("Content type push down");
            if (WorkflowAssociationOrigin.Created != WorkflowAssociationDestination.Created)
                list.Add("Created");
            if (WorkflowAssociationOrigin.Enabled != WorkflowAssociationDestination.Enabled)
                list.Add("Enabled");
            if (WorkflowAssociationOrigin.GloballyEnabled != WorkflowAssociationDestination.GloballyEnabled)
                list.Add("Globally enabled");
            // InstantiationUrl is skipped here, between GloballyEnabled and InternalName.
            if (WorkflowAssociationOrigin.InternalName != WorkflowAssociationDestination.InternalName)
                list.Add("Internal Name");
            if (WorkflowAssociationOrigin.IsAssociationReadOnly != WorkflowAssociationDestination.IsAssociationReadOnly)
                list.Add("Is association ReadOnly");
            if (WorkflowAssociationOrigin.IsDeclarative != WorkflowAssociationDestination.IsDeclarative)
                list.Add("Is Declarative");
            if (WorkflowAssociationOrigin.MarkedForDelete != WorkflowAssociationDestination.MarkedForDelete)
                list.Add("Marked for delete");
            // ModificationUrl is skipped here, just before Modified.
            if (WorkflowAssociationOrigin.Modified != WorkflowAssociationDestination.Modified)
                list.Add("Modified");
            if (WorkflowAssociationOrigin.Name != WorkflowAssociationDestination.Name)
                list.Add("Name");
            if (WorkflowAssociationOrigin.PermissionsRequiredForStartWorkflow != WorkflowAssociationDestination.PermissionsRequiredForStartWorkflow)
                list.Add("Permissions required for start Workflow");
            if (WorkflowAssociationOrigin.SiteOverQuota != WorkflowAssociationDestination.SiteOverQuota)
                list.Add("Site over quota");
            if (WorkflowAssociationOrigin.SiteWriteLocked != WorkflowAssociationDestination.SiteWriteLocked)
                list.Add("Site write locked");
            // StatusUrl is skipped just before this check. Otherwise order and labels match
            // GetDifference, so the result equals GetDifference's unfiltered result with any of
            // the three URL labels removed.
            if (WorkflowAssociationOrigin.TaskListTitle != WorkflowAssociationDestination.TaskListTitle)
                list.Add("Task list Title");
            // Returns a new list per call, empty rather than null when all 24 compared values
            // match.
            return list;
        }
    }
}
