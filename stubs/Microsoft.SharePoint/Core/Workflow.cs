// Stand-in for SharePoint's server object model (Microsoft.SharePoint.Workflow): workflow
// templates, associations and running instances kept in memory on lists, webs and items.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Microsoft.SharePoint.Workflow
{
    public partial class SPWorkflowTemplate
    {
        public SPWorkflowTemplate(Guid id, string name) { Id = id; Name = name; Description = ""; }
        public Guid Id { get; private set; }
        public Guid BaseId { get { return Id; } }
        public string Name { get; set; }
        public string Description { get; set; }
        public bool IsDeclarative { get; set; }
        public bool AllowManual { get; set; }
        public bool AutoStartCreate { get; set; }
        public bool AutoStartChange { get; set; }
        public string AssociationUrl { get; set; }
        public string InstantiationUrl { get; set; }
        public string StatusUrl { get; set; }
        public string Xml { get { return "<WorkflowTemplate Name=\"" + Name + "\" Id=\"" + Id + "\" />"; } }
        public string GetStatusChoices(SPWeb web) { return ""; }
    }

    public partial class SPWorkflowTemplateCollection : SPStoreCollection<SPWorkflowTemplate>
    {
        public SPWorkflowTemplate this[Guid id] { get { return Find(t => t.Id == id); } }
        public SPWorkflowTemplate GetTemplateByName(string name, CultureInfo culture) { return Find(t => Same(t.Name, name)); }
        public SPWorkflowTemplate GetTemplateByBaseID(Guid baseId) { return Find(t => t.BaseId == baseId); }
        public SPWorkflowTemplate Add(SPWorkflowTemplate template) { return AddItem(template); }
    }

    public partial class SPWorkflowAssociation
    {
        internal SPWorkflowAssociation(SPWorkflowTemplate template, string name, SPList taskList, SPList historyList)
        {
            Id = Guid.NewGuid(); BaseTemplate = template; BaseId = template == null ? Guid.Empty : template.Id; Name = name;
            TaskListTitle = taskList == null ? "" : taskList.Title; HistoryListTitle = historyList == null ? "" : historyList.Title;
            TaskListId = taskList == null ? Guid.Empty : taskList.ID; HistoryListId = historyList == null ? Guid.Empty : historyList.ID;
            Created = DateTime.Now; Modified = Created; Enabled = true; Description = "";
        }
        public static SPWorkflowAssociation CreateListAssociation(SPWorkflowTemplate template, string name, SPList taskList, SPList historyList) { return new SPWorkflowAssociation(template, name, taskList, historyList); }
        public static SPWorkflowAssociation CreateWebAssociation(SPWorkflowTemplate template, string name, SPList taskList, SPList historyList) { return new SPWorkflowAssociation(template, name, taskList, historyList); }
        public static SPWorkflowAssociation CreateSiteAssociation(SPWorkflowTemplate template, string name, SPList taskList, SPList historyList) { return new SPWorkflowAssociation(template, name, taskList, historyList); }
        public Guid Id { get; private set; }
        public Guid BaseId { get; private set; }
        public SPWorkflowTemplate BaseTemplate { get; private set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public bool Enabled { get; set; }
        public bool AllowManual { get; set; }
        public bool AutoStartCreate { get; set; }
        public bool AutoStartChange { get; set; }
        public bool AllowAsyncManualStart { get; set; }
        public bool LockItem { get; set; }
        public bool Compressed { get; set; }
        public bool IsDeclarative { get { return BaseTemplate != null && BaseTemplate.IsDeclarative; } }
        public bool MarkedForDelete { get; set; }
        public DateTime Created { get; set; }
        public DateTime Modified { get; set; }
        public int Author { get; set; }
        public int RunningInstances { get; set; }
        public string TaskListTitle { get; set; }
        public string HistoryListTitle { get; set; }
        public Guid TaskListId { get; set; }
        public Guid HistoryListId { get; set; }
        public SPList TaskList { get; set; }
        public SPList HistoryList { get; set; }
        public SPList ParentList { get; internal set; }
        public SPWeb ParentWeb { get; internal set; }
        public SPSite ParentSite { get; internal set; }
        public string AssociationData { get; set; }
        public string InstantiationUrl { get; set; }
        public string StatusUrl { get; set; }
        public string SoapXml { get { return "<WorkflowAssociation Name=\"" + Name + "\" />"; } }
        public bool ContentTypePushDown { get; set; }
        public SPBasePermissions PermissionsManual { get; set; }
    }

    public partial class SPWorkflowAssociationCollection : SPStoreCollection<SPWorkflowAssociation>
    {
        public SPWorkflowAssociation this[Guid associationId] { get { return Find(a => a.Id == associationId); } }
        public SPWorkflowAssociation GetAssociationByName(string name, CultureInfo culture) { return Find(a => Same(a.Name, name)); }
        public SPWorkflowAssociation GetAssociationByBaseID(Guid baseId) { return Find(a => a.BaseId == baseId); }
        public SPWorkflowAssociation Add(SPWorkflowAssociation association) { return AddItem(association); }
        public void Remove(SPWorkflowAssociation association) { RemoveItem(association); }
        public void Remove(Guid associationId) { SPWorkflowAssociation a = this[associationId]; if (a != null) RemoveItem(a); }
        public void Update(SPWorkflowAssociation association) { association.Modified = DateTime.Now; }
    }

    public partial class SPWorkflow
    {
        public SPWorkflow(SPListItem item, SPWorkflowAssociation association)
        {
            InstanceId = Guid.NewGuid(); ParentItem = item; ParentAssociation = association; AssociationId = association == null ? Guid.Empty : association.Id;
            Created = DateTime.Now; Modified = Created; InternalState = SPWorkflowState.Running; Tasks = new SPWorkflowTaskCollection();
            if (item != null) { ItemId = item.ID; ListId = item.ParentList.ID; WebId = item.ParentList.ParentWeb.ID; SiteId = item.ParentList.ParentWeb.Site.ID; }
        }
        public Guid InstanceId { get; private set; }
        public Guid AssociationId { get; private set; }
        public SPWorkflowAssociation ParentAssociation { get; private set; }
        public SPListItem ParentItem { get; private set; }
        public SPList ParentList { get { return ParentItem == null ? null : ParentItem.ParentList; } }
        public SPWeb ParentWeb { get { return ParentList == null ? null : ParentList.ParentWeb; } }
        public int ItemId { get; private set; }
        public Guid ListId { get; private set; }
        public Guid WebId { get; private set; }
        public Guid SiteId { get; private set; }
        public Guid TaskListId { get { return ParentAssociation == null ? Guid.Empty : ParentAssociation.TaskListId; } }
        public Guid HistoryListId { get { return ParentAssociation == null ? Guid.Empty : ParentAssociation.HistoryListId; } }
        public DateTime Created { get; set; }
        public DateTime Modified { get; set; }
        public int Author { get; set; }
        public SPUser AuthorUser { get; set; }
        public SPWorkflowState InternalState { get; set; }
        public bool IsCompleted { get { return (InternalState & SPWorkflowState.Completed) != 0; } }
        public bool IsLocked { get { return (InternalState & SPWorkflowState.Locked) != 0; } }
        public SPWorkflowStatus StatusValue { get; set; }
        public string StatusUrl { get; set; }
        public SPWorkflowTaskCollection Tasks { get; private set; }
        public SPWorkflowModificationCollection Modifications { get { return new SPWorkflowModificationCollection(); } }
        public string Xml { get { return "<Workflow InstanceId=\"" + InstanceId + "\" />"; } }
    }

    public partial class SPWorkflowModification { public Guid Id { get; set; } public Guid TypeId { get; set; } }
    public partial class SPWorkflowModificationCollection : SPStoreCollection<SPWorkflowModification> { }

    public partial class SPWorkflowCollection : SPStoreCollection<SPWorkflow>
    {
        public SPWorkflowCollection() { }
        public SPWorkflowCollection(IEnumerable<SPWorkflow> items) : base(items) { }
        public SPWorkflow this[Guid instanceId] { get { return Find(w => w.InstanceId == instanceId); } }
        public SPWorkflow Add(SPWorkflow workflow) { if (workflow.ParentAssociation != null && (workflow.InternalState & SPWorkflowState.Running) != 0) workflow.ParentAssociation.RunningInstances++; return AddItem(workflow); }
    }

    public partial class SPWorkflowTask : SPListItem
    {
        internal SPWorkflowTask(SPList list, int id) : base(list, id, SPFileSystemObjectType.File, list.RootFolder.ServerRelativeUrl, null, false) { }
        public static bool AlterTask(SPListItem task, System.Collections.Hashtable htData, bool fSynchronous) { foreach (System.Collections.DictionaryEntry e in htData) task[(string)e.Key] = e.Value; task.Update(); return true; }
        public static System.Collections.Hashtable GetExtendedPropertiesAsHashtable(SPListItem task) { return new System.Collections.Hashtable(); }
    }

    public partial class SPWorkflowTaskCollection : SPStoreCollection<SPWorkflowTask>
    {
        public SPWorkflowTaskCollection() { }
    }

    public partial class SPWorkflowManager
    {
        public SPWorkflowManager() { }
        public SPWorkflowCollection GetItemWorkflows(SPListItem item) { return item.Workflows; }
        public SPWorkflowCollection GetItemWorkflows(SPListItem item, SPWorkflowFilter filter) { return item.Workflows; }
        public SPWorkflowTaskCollection GetItemTasks(SPListItem item) { return new SPWorkflowTaskCollection(); }
        public SPWorkflow StartWorkflow(SPListItem item, SPWorkflowAssociation association, string eventData)
        {
            var wf = new SPWorkflow(item, association);
            item.Workflows.Add(wf);
            return wf;
        }
        public static void CancelWorkflow(SPWorkflow workflow) { workflow.InternalState = SPWorkflowState.Cancelled; workflow.StatusValue = SPWorkflowStatus.Canceled; }
        public int CountWorkflows(SPWorkflowAssociation association) { return association.RunningInstances; }
        public int CountWorkflows(SPWorkflowTemplate template, SPSite site) { return AssociationsOf(template, site).Sum(a => a.RunningInstances); }
        public int CountWorkflowAssociations(SPWorkflowTemplate template, SPSite site) { return AssociationsOf(template, site).Count(); }

        /// <summary>The associations of the site collection's webs and lists made from the template.</summary>
        static IEnumerable<SPWorkflowAssociation> AssociationsOf(SPWorkflowTemplate template, SPSite site)
        {
            return site.AllWebs.Cast<SPWeb>().SelectMany(w => w.WorkflowAssociations.Cast<SPWorkflowAssociation>().Concat(w.Lists.Cast<SPList>().SelectMany(l => l.WorkflowAssociations.Cast<SPWorkflowAssociation>())))
                .Where(a => a.BaseId == template.Id);
        }
    }

    public partial class SPWorkflowFilter
    {
        public SPWorkflowFilter() { }
        public SPWorkflowFilter(SPWorkflowState inclusiveFilterStates) { InclusiveFilterStates = inclusiveFilterStates; }
        public SPWorkflowState InclusiveFilterStates { get; set; }
        public SPWorkflowState ExclusiveFilterStates { get; set; }
    }
}
