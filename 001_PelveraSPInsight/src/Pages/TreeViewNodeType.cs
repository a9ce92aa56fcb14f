namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// The kinds of node the report options' browse tree holds (NodeDetails.Type carries the
    /// number; GetImageNode picks the icon by it): sites and folders share the numbers of
    /// UserControls.ListType's Site, Folder, OSDrive and Drive, then the recycle bin.
    /// </summary>
    public enum TreeViewNodeType
    {
        WEB = 1,
        FOLDER = 2,
        SYSTEMFOLDER = 3,
        DESTINATION = 4,
        RECYCLE_BIN = 5
    }
}
