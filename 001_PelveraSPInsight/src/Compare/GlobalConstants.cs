namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// The compare option values and the node type names the compare results carry.
    /// </summary>
    public static class GlobalConstants
    {
        public const string CompareAllowEditsInPlace = "AllowEditsInPlace";
        public const string CompareAllowEditsSelection = "AllowEditsSelection";
        public const string SPListItemType = "SPListItem";
        public const string SPFileType = "SPFile";
        public const string SPContentTypeType = "SPContentType";
    }
}
