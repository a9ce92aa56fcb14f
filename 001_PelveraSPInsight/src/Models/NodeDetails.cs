namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// One node of a browse tree, kept in the TreeViewItem's Tag: a SharePoint web, list or
    /// folder (report options, browse dialog, inventory handler), or a file-system folder
    /// (snapshot destination). Type holds the node kind as text: a list type number, or a
    /// TreeViewNodeType number for folders.
    /// </summary>
    public class NodeDetails
    {
        public string Title { get; set; }
        public string URL { get; set; }
        public string Type { get; set; }
        public string SourceURL { get; set; }
        public string WebUrl { get; set; }
        public string ID { get; set; }
        public int FolderCount { get; set; }
        public int FileCount { get; set; }

        /// <summary>
        /// A SharePoint node: its title, URL, kind, source URL, the URL of the web it is in and
        /// its id (without braces).
        /// </summary>
        public NodeDetails(string title, string url, string type, string sourceUrl, string webUrl, string id)
        {
            Title = title;
            URL = url;
            Type = type;
            SourceURL = sourceUrl;
            WebUrl = webUrl;
            ID = id;
        }

        /// <summary>
        /// A file-system folder: its name, full path, kind, drive root and the number of its
        /// sub-folders and files. The full path serves as its id.
        /// </summary>
        public NodeDetails(string title, string url, string type, string root, int folderCount, int fileCount)
        {
            Title = title;
            URL = url;
            Type = type;
            SourceURL = root;
            ID = url;
            FolderCount = folderCount;
            FileCount = fileCount;
        }
    }
}
