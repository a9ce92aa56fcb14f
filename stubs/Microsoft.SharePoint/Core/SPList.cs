// Stand-in for SharePoint's server object model (Microsoft.SharePoint.SPList and its
// collection): lists and libraries of the in-memory farm, with their items, fields, views,
// forms, content types, event receivers and workflow associations.
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint.Workflow;

namespace Microsoft.SharePoint
{
    public partial class SPList : SPSecurableObject
    {
        readonly SPWeb web;
        internal readonly List<SPListItem> Store = new List<SPListItem>();
        internal int NextItemId = 1;
        SPFieldCollection fields;
        SPViewCollection views;
        SPContentTypeCollection contentTypes;

        internal SPList(SPWeb web, string title, string description, SPListTemplateType template, string url)
        {
            this.web = web;
            ID = Guid.NewGuid();
            Title = title;
            Description = description ?? "";
            BaseTemplate = template;
            BaseType = BaseTypeOf(template);
            Created = DateTime.Now;
            LastItemModifiedDate = Created;
            LastItemDeletedDate = Created;
            string webPath = web.ServerRelativeUrl == "/" ? "" : web.ServerRelativeUrl;
            RootFolder = new SPFolder(web, this, null, webPath + "/" + url);
            fields = new SPFieldCollection(web, this);
            fields.AddListDefaults(BaseType == SPBaseType.DocumentLibrary);
            views = new SPViewCollection(this);
            views.Add("All Items", new System.Collections.Specialized.StringCollection { "Title" }, "", 30, true, true);
            Forms = new SPFormCollection(this);
            contentTypes = new SPContentTypeCollection(web, this);
            contentTypes.AddItem(web.AvailableContentTypes.FindFor(BaseType == SPBaseType.DocumentLibrary ? "Document" : "Item"));
            EventReceivers = new SPEventReceiverDefinitionCollection();
            WorkflowAssociations = new SPWorkflowAssociationCollection();
            Audit = new SPAudit(web.Site, this);
            EnableAttachments = BaseType != SPBaseType.DocumentLibrary;
            AllowDeletion = true;
            OnQuickLaunch = true;
            ContentTypesEnabled = false;
            MajorVersionLimit = 0;
        }

        static SPBaseType BaseTypeOf(SPListTemplateType t)
        {
            switch (t)
            {
                case SPListTemplateType.DocumentLibrary: case SPListTemplateType.PictureLibrary: case SPListTemplateType.XMLForm:
                case SPListTemplateType.WebPageLibrary: case SPListTemplateType.DataConnectionLibrary: case SPListTemplateType.MasterPageCatalog:
                case SPListTemplateType.WebPartCatalog: case SPListTemplateType.ListTemplateCatalog: case SPListTemplateType.WebTemplateCatalog:
                case SPListTemplateType.SolutionCatalog: case SPListTemplateType.ThemeCatalog: case SPListTemplateType.NoCodeWorkflows:
                case SPListTemplateType.HomePageLibrary: case SPListTemplateType.HelpLibrary: case SPListTemplateType.DataSources:
                case SPListTemplateType.MySiteDocumentLibrary:
                    return SPBaseType.DocumentLibrary;
                case SPListTemplateType.DiscussionBoard: return SPBaseType.DiscussionBoard;
                case SPListTemplateType.Survey: return SPBaseType.Survey;
                case SPListTemplateType.IssueTracking: return SPBaseType.Issue;
                default: return SPBaseType.GenericList;
            }
        }

        public Guid ID { get; private set; }
        public string Title { get; set; }
        public string Description { get; set; }
        public SPListTemplateType BaseTemplate { get; private set; }
        public SPBaseType BaseType { get; private set; }
        public SPWeb ParentWeb { get { return web; } }
        public string ParentWebUrl { get { return web.ServerRelativeUrl; } }
        public SPFolder RootFolder { get; private set; }
        public DateTime Created { get; set; }
        public DateTime LastItemModifiedDate { get; set; }
        public DateTime LastItemDeletedDate { get; set; }
        /// <summary>Who created the list; the web's author unless set.</summary>
        public SPUser Author { get { return author ?? web.Author; } set { author = value; } }
        SPUser author;
        public bool Hidden { get; set; }
        public bool EnableVersioning { get; set; }
        public bool EnableMinorVersions { get; set; }
        public int MajorVersionLimit { get; set; }
        public int MajorWithMinorVersionsLimit { get; set; }
        public bool EnableModeration { get; set; }
        public bool ForceCheckout { get; set; }
        public bool EnableAttachments { get; set; }
        public bool EnableFolderCreation { get; set; }
        public bool AllowDeletion { get; set; }
        public bool OnQuickLaunch { get; set; }
        public bool ContentTypesEnabled { get; set; }
        public bool NoCrawl { get; set; }
        public bool IsApplicationList { get; set; }
        public bool IsCatalog { get { return BaseTemplate >= SPListTemplateType.WebTemplateCatalog && BaseTemplate <= SPListTemplateType.AppDataCatalog && BaseTemplate != SPListTemplateType.UserInformation; } }
        public SPAudit Audit { get; private set; }
        public SPFormCollection Forms { get; private set; }
        public SPEventReceiverDefinitionCollection EventReceivers { get; private set; }
        public SPWorkflowAssociationCollection WorkflowAssociations { get; private set; }
        public SPFieldCollection Fields { get { return fields; } }
        public SPViewCollection Views { get { return views; } }
        public SPContentTypeCollection ContentTypes { get { return contentTypes; } }
        public SPView DefaultView { get { return views.Items.FirstOrDefault(v => v.DefaultView) ?? views.Items.FirstOrDefault(); } }
        public string DefaultViewUrl { get { SPView v = DefaultView; return v == null ? RootFolder.ServerRelativeUrl : v.ServerRelativeUrl; } }
        public string DefaultDisplayFormUrl { get { return RootFolder.ServerRelativeUrl + "/DispForm.aspx"; } }
        public string DefaultEditFormUrl { get { return RootFolder.ServerRelativeUrl + "/EditForm.aspx"; } }
        public string DefaultNewFormUrl { get { return RootFolder.ServerRelativeUrl + "/NewForm.aspx"; } }
        public Guid TemplateFeatureId { get; set; }

        protected internal override SPSecurableObject ParentSecurable { get { return web; } }
        internal override SPWeb OwningWeb { get { return web; } }

        internal IEnumerable<SPListItem> AllItems { get { return Store; } }

        /// <summary>Items (files and list items), not folders.</summary>
        public SPListItemCollection Items { get { return new SPListItemCollection(this, Store.Where(i => i.FileSystemObjectType != SPFileSystemObjectType.Folder)); } }
        public SPListItemCollection Folders { get { return new SPListItemCollection(this, Store.Where(i => i.FileSystemObjectType == SPFileSystemObjectType.Folder)); } }
        public int ItemCount { get { return Store.Count; } }

        public SPListItemCollection GetItems(SPQuery query) { return SPQuery.Run(this, query); }
        public SPListItemCollection GetItems(params string[] fields) { return Items; }
        public SPListItemCollection GetItems(SPView view) { return GetItems(new SPQuery(view)); }

        public SPListItem GetItemById(int id)
        {
            SPListItem item = Store.FirstOrDefault(i => i.ID == id);
            if (item == null) throw new ArgumentException("Item does not exist. It may have been deleted by another user.");
            return item;
        }
        public SPListItem GetItemByIdSelectedFields(int id, params string[] fields) { return GetItemById(id); }
        public SPListItem GetItemByUniqueId(Guid uniqueId)
        {
            SPListItem item = Store.FirstOrDefault(i => i.UniqueId == uniqueId);
            if (item == null) throw new ArgumentException("Item does not exist.");
            return item;
        }

        internal SPFile FindFile(string serverRelativeUrl)
        {
            SPListItem item = Store.FirstOrDefault(i => i.FileSystemObjectType == SPFileSystemObjectType.File && i.FileCore != null
                && string.Equals(i.FileCore.ServerRelativeUrl, serverRelativeUrl, StringComparison.OrdinalIgnoreCase));
            return item == null ? null : item.FileCore;
        }

        internal SPFolder FindFolder(string serverRelativeUrl)
        {
            if (string.Equals(RootFolder.ServerRelativeUrl, serverRelativeUrl, StringComparison.OrdinalIgnoreCase)) return RootFolder;
            SPListItem item = Store.FirstOrDefault(i => i.FileSystemObjectType == SPFileSystemObjectType.Folder
                && string.Equals(i.FolderCore.ServerRelativeUrl, serverRelativeUrl, StringComparison.OrdinalIgnoreCase));
            return item == null ? null : item.FolderCore;
        }

        internal SPListItem NewItem(SPFileSystemObjectType type, string folderUrl, string leafName, bool hasFile)
        {
            var item = new SPListItem(this, NextItemId++, type, folderUrl ?? RootFolder.ServerRelativeUrl, leafName, hasFile);
            return item;
        }

        internal void Commit(SPListItem item, bool isNew)
        {
            if (isNew && !Store.Contains(item)) Store.Add(item);
            LastItemModifiedDate = DateTime.Now;
            web.LastItemModifiedDate = LastItemModifiedDate;
            web.Site.RecordChange(new SPChangeItem(isNew ? SPChangeType.Add : SPChangeType.Update, item.ID, ID, web.ID, item.UniqueId));
        }

        internal void Remove(SPListItem item, bool recycle)
        {
            item.Audit.Record(SPAuditMaskType.Delete, SPAuditEventType.Delete, recycle ? "<Recycle>1</Recycle>" : "<Recycle>0</Recycle>");
            Store.Remove(item);
            LastItemDeletedDate = DateTime.Now;
            web.Site.RecordChange(new SPChangeItem(SPChangeType.Delete, item.ID, ID, web.ID, item.UniqueId));
            if (recycle)
                web.Site.RecycleBin.AddItem(new SPRecycleBinItem(web, item.Title, item.FolderUrl, item.Name,
                    item.FileCore != null ? SPRecycleBinItemType.File : SPRecycleBinItemType.ListItem, web.CurrentUser)
                    { Author = item.AuthorUser, AuthorName = item.AuthorUser == null ? "" : item.AuthorUser.Name, AuthorEmail = item.AuthorUser == null ? "" : item.AuthorUser.Email, Size = item.FileCore == null ? 0 : item.FileCore.TotalLength, DocId = item.UniqueId, TimeCreated = item.FileCore == null ? Convert.ToDateTime(item["Created"]) : item.FileCore.TimeCreated,
                      EditorName = Convert.ToString(item.Values["Editor"]).Split(new[] { ";#" }, StringSplitOptions.None).Last() });
        }

        public SPChangeToken CurrentChangeToken { get { return web.Site.CurrentChangeToken; } }
        public SPChangeCollection GetChanges() { return GetChanges(new SPChangeQuery(true, true)); }
        public SPChangeCollection GetChanges(SPChangeToken changeToken) { return GetChanges(new SPChangeQuery(true, true) { ChangeTokenStart = changeToken }); }
        public SPChangeCollection GetChanges(SPChangeQuery query) { return SPChangeCollection.Select(web.Site.ChangeLog, query, c => c.ListIdOrEmpty == ID); }

        public void Update() { }
        public void Update(bool bFromMigration) { }
        public void Delete() { web.Lists.Delete(ID); }
        public Guid Recycle() { web.Lists.Delete(ID); return Guid.NewGuid(); }
        public override string ToString() { return Title; }
    }

    public partial class SPDocumentLibrary : SPList
    {
        internal SPDocumentLibrary(SPWeb web, string title, string description, SPListTemplateType template, string url) : base(web, title, description, template, url) { }
        public string DocumentTemplateUrl { get { return RootFolder.ServerRelativeUrl + "/Forms/template.dotx"; } }
        public bool IsCatalogLibrary { get { return IsCatalog; } }
        public SPListItemCollection GetItemsInFolder(SPView view, SPFolder folder) { return new SPListItemCollection(this, Store.Where(i => string.Equals(i.FolderUrl, folder.ServerRelativeUrl, StringComparison.OrdinalIgnoreCase))); }
    }

    public partial class SPPictureLibrary : SPDocumentLibrary
    {
        internal SPPictureLibrary(SPWeb web, string title, string description, string url) : base(web, title, description, SPListTemplateType.PictureLibrary, url) { }
        public int ThumbnailSize { get; set; }
        public int WebImageHeight { get; set; }
        public int WebImageWidth { get; set; }
    }

    public partial class SPListCollection : SPStoreCollection<SPList>
    {
        readonly SPWeb web;
        internal SPListCollection(SPWeb web) { this.web = web; }
        public SPList this[string strListName] { get { return FindOrThrow(l => Same(l.Title, strListName), strListName); } }
        public SPList this[Guid uniqueID] { get { return FindOrThrow(l => l.ID == uniqueID, uniqueID.ToString()); } }
        public SPList TryGetList(string listTitle) { return Find(l => Same(l.Title, listTitle)); }
        public SPList GetList(Guid uniqueID, bool bFetchMetadata) { return this[uniqueID]; }
        public SPWeb Web { get { return web; } }

        public Guid Add(string title, string description, SPListTemplateType templateType)
        {
            string url = (templateType == SPListTemplateType.DocumentLibrary || templateType == SPListTemplateType.PictureLibrary || templateType == SPListTemplateType.WebPageLibrary)
                ? title.Replace(" ", "") : "Lists/" + title.Replace(" ", "");
            return Add(title, description, url, templateType).ID;
        }

        public Guid Add(string title, string description, string url, string featureId, int templateType, string docTemplateType)
        {
            return Add(title, description, url, (SPListTemplateType)templateType).ID;
        }

        /// <summary>Creates a list at the given web-relative URL (stand-in helper).</summary>
        public SPList Add(string title, string description, string url, SPListTemplateType templateType)
        {
            SPList list;
            if (templateType == SPListTemplateType.PictureLibrary) list = new SPPictureLibrary(web, title, description, url);
            else if (templateType == SPListTemplateType.DocumentLibrary || templateType == SPListTemplateType.WebPageLibrary || templateType == SPListTemplateType.XMLForm
                || templateType == SPListTemplateType.MasterPageCatalog || templateType == SPListTemplateType.WebPartCatalog || templateType == SPListTemplateType.HomePageLibrary
                || templateType == SPListTemplateType.DataConnectionLibrary || templateType == SPListTemplateType.SolutionCatalog || templateType == SPListTemplateType.ListTemplateCatalog
                || templateType == SPListTemplateType.WebTemplateCatalog || templateType == SPListTemplateType.ThemeCatalog)
                list = new SPDocumentLibrary(web, title, description, templateType, url);
            else list = new SPList(web, title, description, templateType, url);
            if (list is SPDocumentLibrary && Same(title, "Pages")) Publishing.PublishingWeb.AddPageFields(list);
            AddItem(list);
            web.Site.RecordChange(new SPChangeList(SPChangeType.Add, list.ID, web.ID));
            return list;
        }

        public void Delete(Guid uniqueID)
        {
            SPList l = Find(x => x.ID == uniqueID);
            if (l == null) return;
            RemoveItem(l);
            web.Site.RecordChange(new SPChangeList(SPChangeType.Delete, l.ID, web.ID));
        }
    }
}
