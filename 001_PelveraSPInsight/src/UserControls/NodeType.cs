// The kind of a SharePoint node in the snapshot explorer's tree (TakeSnapShot reads it back
// from the node's NodeDetails.Type). A web
// has the number the inventory handler gives sub-webs ("1"); a list node holds its list template
// number (ListType) instead.
namespace Pelvera.SPInsight.UserControls
{
    public enum NodeType
    {
        /// <summary>The site collection (root) node the explorer opens.</summary>
        Site = 0,
        /// <summary>A web below the root.</summary>
        Web = 1,
    }
}
