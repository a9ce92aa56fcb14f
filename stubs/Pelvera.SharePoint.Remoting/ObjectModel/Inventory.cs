// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): the inventory
// callback of Pelvera.SharePoint.ObjectModel. SPWeb and SPList report each web, list, folder and
// item they find on the site to an ICollectInventoryRequest as an InventoryRequestResult.
namespace Pelvera.SharePoint.ObjectModel
{
    public partial interface ICollectInventoryRequest
    {
        /// <summary>Where the inventory starts (a web, list or folder URL).</summary>
        string Url { get; set; }

        void OnCollect(InventoryRequestResult result);
    }

    public partial class InventoryRequestResult
    {
        internal const int WebObject = 0;
        internal const int ListObject = 1;
        internal const int FolderObject = 2;
        internal const int ItemObject = 3;

        internal InventoryRequestResult(int objectType, string itemName, string sourceUrl, string id, int listType, double size)
        {
            this.ObjectType = objectType;
            this.ItemName = itemName ?? "";
            this.SourceURL = sourceUrl ?? "";
            this.ID = id ?? "";
            this.ListType = listType;
            this.Size = size;
        }

        /// <summary>0 web, 1 list, 2 folder, 3 item.</summary>
        public int ObjectType { get; private set; }
        public string ItemName { get; private set; }
        public string SourceURL { get; private set; }
        public string ID { get; private set; }
        /// <summary>The list template number of the list (or of the list that holds the folder or item).</summary>
        public int ListType { get; private set; }
        /// <summary>The size of an item's file, in megabytes.</summary>
        public double Size { get; private set; }
    }
}
