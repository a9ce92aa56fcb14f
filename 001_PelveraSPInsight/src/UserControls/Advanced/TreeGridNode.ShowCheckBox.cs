namespace Pelvera.SPInsight.UserControls.Advanced
{
    public partial class TreeGridNode
    {
        /// <summary>Whether the node's row offers a check box; the compare trackers switch it off for their result rows.</summary>
        public bool ShowCheckBox { get; set; }
    }
}
