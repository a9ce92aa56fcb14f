// Stand-in for SharePoint Server publishing (Microsoft.SharePoint.Publishing.dll): a publishing
// web is a web with a "Pages" library; its pages are that library's .aspx files, with the search
// engine fields (SeoBrowserTitle, SeoMetaDescription, SeoKeywords, RobotsNoIndex) the library gives them.
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint;

namespace Microsoft.SharePoint.Publishing
{
    public partial class PublishingWeb
    {
        readonly SPWeb web;
        PublishingWeb(SPWeb web) { this.web = web; }
        public static bool IsPublishingWeb(SPWeb web) { return web.Lists.TryGetList("Pages") != null; }
        public static PublishingWeb GetPublishingWeb(SPWeb web)
        {
            if (web == null) throw new ArgumentNullException("web");
            if (!IsPublishingWeb(web)) throw new InvalidOperationException("The web " + web.Url + " is not a publishing web.");
            return new PublishingWeb(web);
        }
        public SPWeb Web { get { return web; } }
        public SPList PagesList { get { return web.Lists.TryGetList("Pages"); } }
        public Guid PagesListId { get { return PagesList.ID; } }
        public string PagesListName { get { return PagesList.RootFolder.Name; } }
        public string Url { get { return web.Url; } }
        public string Title { get { return web.Title; } }
        public SPFile DefaultPage { get { return PagesList.RootFolder.Files.Items.FirstOrDefault(); } }
        public PublishingPageCollection GetPublishingPages() { return new PublishingPageCollection(this, PagesList.Items.Items.Where(i => i.File != null).Select(i => new PublishingPage(this, i))); }
        public PageLayoutCollection GetAvailablePageLayouts() { return new PageLayoutCollection(GetPublishingPages().Items.Select(p => p.Layout).Where(l => l != null).GroupBy(l => l.ServerRelativeUrl).Select(g => g.First())); }
        public void Close() { }

        /// <summary>The search engine fields that a publishing web's Pages library gives its pages.</summary>
        internal static void AddPageFields(SPList pages)
        {
            string[,] seo = { { "SeoBrowserTitle", "Browser Title", "Text" }, { "SeoMetaDescription", "Meta Description", "Note" }, { "SeoKeywords", "Meta Keywords", "Note" }, { "RobotsNoIndex", "Hide from Internet Search Engines", "Boolean" } };
            for (int i = 0; i < seo.GetLength(0); i++)
                pages.Fields.Add(new SPField(pages.Fields, seo[i, 2], seo[i, 1]) { InternalName = seo[i, 0], StaticName = seo[i, 0], Group = "_Hidden" });
        }
    }

    public partial class PublishingPage
    {
        readonly PublishingWeb web;
        readonly SPListItem item;
        internal PublishingPage(PublishingWeb web, SPListItem item) { this.web = web; this.item = item; }
        public static bool IsPublishingPage(SPListItem listItem) { return listItem != null && listItem.ParentList.Title == "Pages" && listItem.File != null; }
        public static PublishingPage GetPublishingPage(SPListItem item) { return new PublishingPage(PublishingWeb.GetPublishingWeb(item.ParentList.ParentWeb), item); }
        public SPListItem ListItem { get { return item; } }
        public PublishingWeb PublishingWeb { get { return web; } }
        public string Name { get { return item.Name; } }
        public string Title { get { return item.Title; } }
        public string Url { get { return item.Url; } }
        public string Description { get { return Convert.ToString(item.Values.ContainsKey("Comments") ? item.Values["Comments"] : ""); } }
        public SPContentType ContentType { get { return item.ContentType; } }
        public DateTime CreatedDate { get { return (DateTime)item["Created"]; } }
        public DateTime LastModifiedDate { get { return (DateTime)item["Modified"]; } }
        public SPUser CreatedBy { get { return item.File.Author; } }
        public SPUser LastModifiedBy { get { return item.File.ModifiedBy; } }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public SPUser Contact { get; set; }
        public string ContactName { get; set; }
        public string ContactEmail { get; set; }
        public PageLayout Layout
        {
            get
            {
                object layout; item.Values.TryGetValue("PublishingPageLayout", out layout);
                string s = Convert.ToString(layout);
                if (string.IsNullOrEmpty(s)) return null;
                string url = s.Split(',')[0].Trim();
                return new PageLayout(url, s.Contains(",") ? s.Substring(s.IndexOf(',') + 1).Trim() : System.IO.Path.GetFileNameWithoutExtension(url));
            }
        }
        public void Update() { item.Update(); }
    }

    public partial class PublishingPageCollection : SPTypedCollection<PublishingPage>
    {
        readonly PublishingWeb web;
        internal PublishingPageCollection(PublishingWeb web, IEnumerable<PublishingPage> items) : base(items) { this.web = web; }
        public PublishingPage this[string pageUrl] { get { return Find(p => Same(p.Url, pageUrl) || Same(p.Name, pageUrl)); } }
    }

    public partial class PageLayout
    {
        internal PageLayout(string serverRelativeUrl, string title) { ServerRelativeUrl = serverRelativeUrl; Title = title; Name = System.IO.Path.GetFileName(serverRelativeUrl); Description = ""; }
        public string Name { get; private set; }
        public string Title { get; private set; }
        public string Description { get; private set; }
        public string ServerRelativeUrl { get; private set; }
        public SPContentType AssociatedContentType { get; set; }
        public SPListItem ListItem { get; set; }
    }

    public partial class PageLayoutCollection : SPTypedCollection<PageLayout>
    {
        internal PageLayoutCollection(IEnumerable<PageLayout> items) : base(items) { }
    }
}
