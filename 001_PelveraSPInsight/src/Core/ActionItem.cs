namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// An entry of the context page's action list (for example "Reconnect"): its icon and its
    /// name, which the click handler matches.
    /// </summary>
    public class ActionItem
    {
        public string Image { get; set; }
        public string Name { get; set; }
    }

    /// <summary>
    /// An entry of a site tile's user pop-up in SelectSiteCollection (for example "Switch user"):
    /// its icon and its name.
    /// </summary>
    public class ConnectedUser
    {
        public string Image { get; set; }
        public string Name { get; set; }
    }
}
