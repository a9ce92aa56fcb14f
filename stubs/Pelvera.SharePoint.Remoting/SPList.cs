// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): SPList, SPFolder and
// SPFile of a remote web. A list is built from the List element of Lists.asmx GetListCollection;
// folders and files are probed, written and deleted with plain HTTP requests (HEAD, PUT, DELETE) on
// their URLs, and their check-out state is read through Lists.asmx.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.SharePoint.ObjectModel;

namespace Pelvera.SharePoint.Remoting
{
    public partial class SPList
    {
        internal SPList(SPWeb parentWeb, XmlElement list)
        {
            this.ParentWeb = parentWeb;
            Guid id;
            Guid.TryParse(list.GetAttribute("ID"), out id);
            this.ID = id;
            this.Title = list.GetAttribute("Title");
            this.DefaultViewUrl = list.GetAttribute("DefaultViewUrl");
            int number;
            this.BaseTemplate = int.TryParse(list.GetAttribute("ServerTemplate"), out number) ? number : (int)SPListTemplateType.InvalidType;
            this.BaseType = int.TryParse(list.GetAttribute("BaseType"), out number) ? number : 0;
            this.Hidden = string.Equals(list.GetAttribute("Hidden"), "True", StringComparison.OrdinalIgnoreCase);
            string root = list.GetAttribute("RootFolder");
            if (string.IsNullOrEmpty(root))
            {
                // Without RootFolder the list's folder is the view's folder, less a "Forms" folder.
                string view = this.DefaultViewUrl ?? "";
                root = view.Contains("/") ? view.Substring(0, view.LastIndexOf('/')) : view;
                if (root.EndsWith("/Forms", StringComparison.OrdinalIgnoreCase))
                {
                    root = root.Substring(0, root.Length - "/Forms".Length);
                }
            }
            this.OriginalServerRelativeUrl = root.TrimEnd('/');
        }

        public SPWeb ParentWeb { get; private set; }
        public Guid ID { get; private set; }
        public string Title { get; private set; }
        public string DefaultViewUrl { get; private set; }
        /// <summary>The list's base type number (1 for a document library).</summary>
        public int BaseType { get; private set; }
        internal int BaseTemplate { get; private set; }
        internal bool Hidden { get; private set; }

        /// <summary>The absolute URL of the list's root folder.</summary>
        public string AbsoluteUrl { get { return this.ParentWeb.AbsoluteUrl(this.OriginalServerRelativeUrl); } }

        /// <summary>
        /// Reports the folders and items found at the request's Url (a folder of this list) to
        /// <paramref name="request"/>, read through Lists.asmx GetListItems. With
        /// <paramref name="recursive"/> every folder below is walked too; without
        /// <paramref name="includeItems"/> only folders are reported.
        /// </summary>
        public void GetInventory(ICollectInventoryRequest request, bool recursive, bool includeItems)
        {
            string folder = SPWeb.ServerRelativePath(string.IsNullOrEmpty(request.Url) ? this.AbsoluteUrl : request.Url);
            string pagingToken = null;
            do
            {
                string queryOptions = "<QueryOptions><Folder>" + System.Security.SecurityElement.Escape(folder) + "</Folder>"
                    + (recursive ? "<ViewAttributes Scope=\"RecursiveAll\"/>" : "")
                    + (pagingToken == null ? "" : "<Paging ListItemCollectionPositionNext=\"" + System.Security.SecurityElement.Escape(pagingToken) + "\"/>")
                    + "</QueryOptions>";
                string parameters = HttpRequestManager.Param("listName", this.ID.ToString("B"))
                    + "<viewFields><ViewFields><FieldRef Name=\"FileLeafRef\"/><FieldRef Name=\"FileRef\"/><FieldRef Name=\"FSObjType\"/><FieldRef Name=\"File_x0020_Size\"/><FieldRef Name=\"UniqueId\"/><FieldRef Name=\"Title\"/></ViewFields></viewFields>"
                    + HttpRequestManager.Param("rowLimit", "1000")
                    + "<queryOptions>" + queryOptions + "</queryOptions>";
                var result = this.ParentWeb.RequestManager.Soap(this.ParentWeb.Url, "Lists", "GetListItems", parameters);
                foreach (var row in SPWeb.Elements(result, "row"))
                {
                    bool isFolder = LookupValue(row.GetAttribute("ows_FSObjType")) == "1";
                    if (!isFolder && !includeItems)
                    {
                        continue;
                    }
                    string name = LookupValue(row.GetAttribute("ows_FileLeafRef"));
                    string url = this.ParentWeb.AbsoluteUrl("/" + LookupValue(row.GetAttribute("ows_FileRef")).TrimStart('/'));
                    double size;
                    double.TryParse(LookupValue(row.GetAttribute("ows_File_x0020_Size")), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out size);
                    request.OnCollect(new InventoryRequestResult(isFolder ? InventoryRequestResult.FolderObject : InventoryRequestResult.ItemObject,
                        name, url, LookupValue(row.GetAttribute("ows_UniqueId")), this.BaseTemplate, size / 1048576.0));
                }
                var data = SPWeb.Elements(result, "data").FirstOrDefault();
                pagingToken = data == null ? null : data.GetAttribute("ListItemCollectionPositionNext");
            }
            while (!string.IsNullOrEmpty(pagingToken));
        }

        // Lookup-style values come as "id;#value".
        private static string LookupValue(string value)
        {
            int index = (value ?? "").IndexOf(";#", StringComparison.Ordinal);
            return index < 0 ? (value ?? "") : value.Substring(index + 2);
        }

        /// <summary>The server-relative URL of the list's root folder.</summary>
        public string OriginalServerRelativeUrl { get; private set; }

        /// <summary>The same list in the CSOM, when the caller has loaded it (null otherwise).</summary>
        public Microsoft.SharePoint.Client.List CSOMList { get; internal set; }

        /// <summary>A file of the list at <paramref name="filePath"/>, whether or not it exists yet (to be written with SaveBinary).</summary>
        public SPFile GetFastFile(string fileName, string filePath)
        {
            string path = string.IsNullOrEmpty(filePath) ? this.OriginalServerRelativeUrl + "/" + fileName : filePath;
            return new SPFile(this.ParentWeb, this.ParentWeb.AbsoluteUrl(path), this);
        }

        public override string ToString()
        {
            return this.Title;
        }
    }

    public partial class SPFolder
    {
        internal SPFolder(SPWeb parentWeb, string url)
        {
            this.ParentWeb = parentWeb;
            this.Url = url;
        }

        internal SPWeb ParentWeb { get; private set; }
        internal string Url { get; private set; }
        internal string ServerRelativeUrl { get { return SPWeb.ServerRelativePath(this.Url); } }
        public string AbsoluteUrl { get { return this.Url; } }

        /// <summary>The list whose root folder holds this folder, or null.</summary>
        public SPList ContainingList { get { return this.ParentWeb.GetList(this.ServerRelativeUrl); } }

        /// <summary>True when the site answers for the folder's URL.</summary>
        public bool Exists
        {
            get
            {
                WebHeaderCollection headers;
                var status = this.ParentWeb.RequestManager.Probe(this.Url + "/", "HEAD", out headers);
                return (int)status < 400;
            }
        }
    }

    public partial class SPFile
    {
        internal SPFile(SPWeb parentWeb, string url)
            : this(parentWeb, url, null)
        {
        }

        internal SPFile(SPWeb parentWeb, string url, SPList parentList)
        {
            this.ParentWeb = parentWeb;
            this.Url = url;
            this.ParentList = parentList;
        }

        internal SPWeb ParentWeb { get; private set; }
        internal SPList ParentList { get; private set; }
        internal string Url { get; private set; }
        internal string Name { get { return Uri.UnescapeDataString(this.Url.Substring(this.Url.LastIndexOf('/') + 1)); } }
        internal string ServerRelativeUrl { get { return SPWeb.ServerRelativePath(this.Url); } }

        public bool Exists
        {
            get
            {
                WebHeaderCollection headers;
                return this.ParentWeb.RequestManager.Probe(this.Url, "HEAD", out headers) == HttpStatusCode.OK;
            }
        }

        /// <summary>True when the file's item names a user in CheckoutUser (read through Lists.asmx GetListItems).</summary>
        public bool IsCheckedOut
        {
            get
            {
                var list = this.ParentList ?? this.ParentWeb.GetList(this.ServerRelativeUrl);
                if (list == null)
                {
                    return false;
                }
                string folder = this.ServerRelativeUrl.Substring(0, this.ServerRelativeUrl.LastIndexOf('/'));
                string parameters = HttpRequestManager.Param("listName", list.ID.ToString("B"))
                    + "<query><Query><Where><Eq><FieldRef Name=\"FileLeafRef\"/><Value Type=\"File\">" + System.Security.SecurityElement.Escape(this.Name) + "</Value></Eq></Where></Query></query>"
                    + "<viewFields><ViewFields><FieldRef Name=\"CheckoutUser\"/></ViewFields></viewFields>"
                    + "<queryOptions><QueryOptions><Folder>" + System.Security.SecurityElement.Escape(folder) + "</Folder></QueryOptions></queryOptions>";
                var result = this.ParentWeb.RequestManager.Soap(this.ParentWeb.Url, "Lists", "GetListItems", parameters);
                var row = SPWeb.Elements(result, "row").FirstOrDefault();
                return row != null && !string.IsNullOrEmpty(row.GetAttribute("ows_CheckoutUser"));
            }
        }

        /// <summary>Writes <paramref name="content"/> to the file's URL (an HTTP PUT; a new version where versioning is on).</summary>
        public void SaveBinary(Stream content, string checkInComment)
        {
            byte[] bytes;
            using (var memory = new MemoryStream())
            {
                content.CopyTo(memory);
                bytes = memory.ToArray();
            }
            var request = this.ParentWeb.RequestManager.CreateRequest(this.Url, "PUT");
            request.ContentType = "application/octet-stream";
            if (!string.IsNullOrEmpty(checkInComment))
            {
                request.Headers["X-CheckInComment"] = Uri.EscapeDataString(checkInComment);
            }
            this.ParentWeb.RequestManager.Send(request, bytes).Close();
        }

        /// <summary>The SharePoint 2007 form: the two flags ask the server to check the required fields and to keep a version.</summary>
        public void SaveBinary(Stream content, string checkInComment, bool checkRequiredFields, bool createVersion)
        {
            this.SaveBinary(content, checkInComment);
        }

        public void Delete()
        {
            var request = this.ParentWeb.RequestManager.CreateRequest(this.Url, "DELETE");
            try
            {
                this.ParentWeb.RequestManager.Send(request, null).Close();
            }
            catch (WebException ex)
            {
                var response = ex.Response as HttpWebResponse;
                if (response == null || response.StatusCode != HttpStatusCode.NotFound)
                {
                    throw;
                }
            }
        }
    }
}
