// Stand-in for SharePoint's server object model: the part of the farm file loader (FarmLoader.cs)
// that reads times and changes, alerts, list workflows (with their Author) and file versions. Times in the farm file
// are UTC; a Site's Created dates its root web (and the User Information List's items), a Site's or Web's Created the
// task and history lists made for its workflow associations. See farm.example.xml beside this project for the format.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Microsoft.SharePoint.Workflow;

namespace Microsoft.SharePoint.Administration
{
    public static partial class FarmLoader
    {
        static DateTime? T(XElement e, string name)
        {
            DateTime d;
            return DateTime.TryParse(A(e, name, ""), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal, out d) ? d : (DateTime?)null;
        }

        /// <summary>Sets the time of the last change recorded that matches (when the farm file gives one).</summary>
        static void Stamp(SPWeb web, DateTime? time, Func<SPChange, bool> match = null)
        {
            if (time == null) return;
            SPChange c = web.Site.Store.ChangeLog.Last(match ?? (x => true));
            c.Time = time.Value;
            c.ChangeToken = new SPChangeToken(SPChangeCollection.CollectionScope.Site, c.SiteId, c.Time) { ChangeNumber = c.ChangeToken.ChangeNumber };
        }

        /// <summary>A web's Created time (its Add change), its Change entries and its alerts.</summary>
        static void LoadWebTimes(SPWeb web, XElement e)
        {
            if (T(e, "Created") != null) { web.Created = T(e, "Created").Value; Stamp(web, web.Created, c => c is SPChangeWeb && ((SPChangeWeb)c).Id == web.ID && c.ChangeType == SPChangeType.Add); }
            if (web.IsRootWeb) web.Site.Created = web.Created;
            foreach (XElement c in e.Elements("Change")) { web.Site.RecordChange(new SPChangeWeb(En(c, "Kind", SPChangeType.Update), web.ID)); Stamp(web, T(c, "Time")); }
            foreach (XElement a in e.Elements("Alert"))
            {
                SPAlert alert = web.Alerts.Add();
                alert.Title = A(a, "Title"); alert.User = web.EnsureUser(A(a, "User"));
                alert.List = web.Lists[A(a, "List")];
                if (A(a, "Item") != null) alert.Item = ItemOf(alert.List, A(a, "Item"));
                alert.AlertType = alert.Item == null ? SPAlertType.List : SPAlertType.Item;
                alert.EventType = En(a, "EventType", SPEventType.All);
                alert.AlertFrequency = En(a, "Frequency", SPAlertFrequency.Immediate);
                alert.AlertTime = T(a, "Time") ?? DateTime.MinValue;
                alert.Status = En(a, "Status", SPAlertStatus.On);
                alert.Properties["filterindex"] = A(a, "Filter", "0");
            }
        }

        static SPListItem ItemOf(SPList list, string name) { return list.Items.Items.First(i => i.Title == name || i.Name == name); }

        /// <summary>A list's Created time (its Add change), its Change entries and workflow associations.</summary>
        static void LoadListTimes(SPList list, XElement l)
        {
            if (T(l, "Created") != null) { list.Created = T(l, "Created").Value; Stamp(list.ParentWeb, list.Created, c => c is SPChangeList && ((SPChangeList)c).Id == list.ID && c.ChangeType == SPChangeType.Add); }
            foreach (XElement c in l.Elements("Change")) { list.ParentWeb.Site.RecordChange(new SPChangeList(En(c, "Kind", SPChangeType.Update), list.ID, list.ParentWeb.ID)); Stamp(list.ParentWeb, T(c, "Time")); }
            foreach (XElement a in l.Elements("WorkflowAssociation")) LoadListWorkflow(list, a);
        }

        /// <summary>A list that the farm file does not declare, made for a workflow association: created when its
        /// web was (the Created of the Web or Site element w).</summary>
        static SPList MadeList(SPWeb web, XElement w, string title, SPListTemplateType type)
        {
            SPList list = web.Lists.Add(title, "", "Lists/" + title.Replace(" ", ""), type);
            if (T(w, "Created") != null) { list.Created = T(w, "Created").Value; Stamp(web, list.Created, c => c is SPChangeList && ((SPChangeList)c).Id == list.ID && c.ChangeType == SPChangeType.Add); }
            return list;
        }

        /// <summary>An item's or file's Created (its Add change) and Modified (an Update change) times,
        /// its earlier versions (Version, oldest first) and its Change entries; a Delete change
        /// removes it to the recycle bin (deleted by By, a login).</summary>
        static void LoadItemTimes(SPListItem item, XElement x)
        {
            SPWeb web = item.ParentList.ParentWeb;
            DateTime? created = T(x, "Created"), modified = T(x, "Modified");
            if (created != null && modified == null) item.Values["Modified"] = item.Values["Created"];
            Stamp(web, created, c => c is SPChangeItem && ((SPChangeItem)c).UniqueId == item.UniqueId && c.ChangeType == SPChangeType.Add);
            // A file's properties are saved by an update as it is loaded; where the farm file gives its times, that update gives way to them.
            if (item.File != null && (created != null || modified != null))
            {
                SPChange saved = web.Site.Store.ChangeLog.Last(c => c is SPChangeItem && ((SPChangeItem)c).UniqueId == item.UniqueId && c.ChangeType == SPChangeType.Update);
                web.Site.Store.ChangeLog.Remove(saved);
            }
            if (modified != null && modified != created) { item.ParentList.Commit(item, false); Stamp(web, modified); }
            if (item.File != null)
            {
                item.File.TimeCreated = created ?? item.File.TimeCreated;
                item.File.TimeLastModified = modified ?? created ?? item.File.TimeLastModified;
                int n = 0;
                foreach (XElement v in x.Elements("Version"))
                {
                    var values = new Dictionary<string, object>(item.Values, StringComparer.OrdinalIgnoreCase);
                    foreach (XAttribute a in v.Attributes().Where(a => !Reserved.Contains(a.Name.LocalName) && a.Name != "By" && a.Name != "Comment")) values[a.Name.LocalName] = a.Value;
                    values["_UIVersionString"] = ++n + ".0"; values["_UIVersion"] = n * 512; values["Modified"] = T(v, "Modified") ?? item.File.TimeCreated;
                    SPUser by = A(v, "By") == null ? item.File.Author : web.EnsureUser(A(v, "By"));
                    values["Editor"] = by.ID + ";#" + by.Name;
                    item.History.Insert(0, values);
                    item.File.VersionStore.Add(new SPFileVersion(item.File, n, new byte[int.Parse(A(v, "Size", "0"))], (DateTime)values["Modified"], by, A(v, "Comment")));
                }
                if (n > 0) { item.Values["_UIVersionString"] = n + 1 + ".0"; item.Values["_UIVersion"] = (n + 1) * 512; item.File.Properties["vti_sourcecontrolversion"] = "V" + (n + 1) + ".0"; }
            }
            foreach (XElement c in x.Elements("Change"))
            {
                SPChangeType kind = En(c, "Kind", SPChangeType.Update);
                if (kind == SPChangeType.Delete)
                {
                    item.Recycle();
                    SPRecycleBinItem bin = web.Site.RecycleBin.Items.Last();
                    if (A(c, "By") != null) { bin.DeletedBy = web.EnsureUser(A(c, "By")); bin.DeletedByName = bin.DeletedBy.Name; bin.DeletedByEmail = bin.DeletedBy.Email; }
                    bin.DeletedDate = T(c, "Time") ?? bin.DeletedDate;
                }
                else web.Site.RecordChange(new SPChangeItem(kind, item.ID, item.ParentList.ID, web.ID, item.UniqueId));
                Stamp(web, T(c, "Time"));
            }
        }

        /// <summary>After a site collection is loaded: its change log in time order, and each list's
        /// and web's last item change and deletion times taken from it.</summary>
        static void FinishTimes(SPSite site)
        {
            List<SPChange> log = site.Store.ChangeLog;
            List<SPChange> ordered = log.OrderBy(c => c.Time).ToList();
            log.Clear(); log.AddRange(ordered);
            for (int i = 0; i < log.Count; i++) log[i].ChangeToken.ChangeNumber = i + 1;
            site.Store.NextChangeNumber = log.Count + 1;
            foreach (SPWeb web in site.AllWebs)
            {
                foreach (SPList list in web.Lists)
                {
                    var items = log.OfType<SPChangeItem>().Where(c => c.ListId == list.ID).ToList();
                    list.LastItemModifiedDate = items.Where(c => c.ChangeType != SPChangeType.Delete).Select(c => c.Time).DefaultIfEmpty(list.Created).Max();
                    list.LastItemDeletedDate = items.Where(c => c.ChangeType == SPChangeType.Delete).Select(c => c.Time).DefaultIfEmpty(list.Created).Max();
                }
                web.LastItemModifiedDate = log.OfType<SPChangeItem>().Where(c => c.WebId == web.ID && c.ChangeType != SPChangeType.Delete).Select(c => c.Time).DefaultIfEmpty(web.Created).Max();
            }
        }

        /// <summary>A workflow associated with a list: a WorkflowStatus column named after it, and the
        /// workflows running on its items (Item, by title or name) with their Status.</summary>
        static void LoadListWorkflow(SPList list, XElement a)
        {
            SPWeb web = list.ParentWeb;
            string templateName = A(a, "Template", A(a, "Name"));
            SPWorkflowTemplate template = web.WorkflowTemplates.GetTemplateByName(templateName, CultureInfo.InvariantCulture)
                ?? web.WorkflowTemplates.Add(new SPWorkflowTemplate(Guid.NewGuid(), templateName));
            SPList tasks = A(a, "TaskList") == null ? null : web.Lists.TryGetList(A(a, "TaskList")) ?? MadeList(web, a.Parent.Parent, A(a, "TaskList"), SPListTemplateType.Tasks);
            SPList history = A(a, "HistoryList") == null ? null : web.Lists.TryGetList(A(a, "HistoryList")) ?? MadeList(web, a.Parent.Parent, A(a, "HistoryList"), SPListTemplateType.WorkflowHistory);
            SPWorkflowAssociation association = SPWorkflowAssociation.CreateListAssociation(template, A(a, "Name"), tasks, history);
            association.ParentList = list; association.ParentWeb = web;
            association.Description = A(a, "Description", "");
            association.AllowManual = B(a, "AllowManual"); association.AutoStartCreate = B(a, "AutoStartCreate"); association.AutoStartChange = B(a, "AutoStartChange");
            association.Created = T(a, "Created") ?? association.Created; association.Modified = T(a, "Modified") ?? association.Created;
            // Its author (a login; default the owner) is a user of the site collection; it joins no web's users (the farm file lists those).
            association.Author = (A(a, "Author") == null ? web.Site.Owner : web.EnsureUser(A(a, "Author"))).ID;
            list.WorkflowAssociations.Add(association);
            string column = list.Fields.Add(A(a, "Name"), SPFieldType.WorkflowStatus, false);
            foreach (XElement w in a.Elements("Workflow"))
            {
                SPListItem item = ItemOf(list, A(w, "Item"));
                var workflow = new SPWorkflow(item, association);
                workflow.AuthorUser = A(w, "Initiator") == null ? web.Site.Owner : web.EnsureUser(A(w, "Initiator"));
                workflow.Author = workflow.AuthorUser.ID;
                workflow.Created = T(w, "Started") ?? workflow.Created;
                workflow.Modified = T(w, "LastRun") ?? workflow.Created;
                workflow.StatusValue = En(w, "Status", SPWorkflowStatus.InProgress);
                workflow.InternalState = workflow.StatusValue == SPWorkflowStatus.Completed ? SPWorkflowState.Completed : SPWorkflowState.Running;
                item.Workflows.Add(workflow);
                item.Values[column] = (int)workflow.StatusValue;
            }
        }
    }
}
