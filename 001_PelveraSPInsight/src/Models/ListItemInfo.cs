namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// An entry of the list items SelectAgent keeps in _listItems. No caller reads a member of it.
    /// </summary>
    public class ListItemInfo
    {
    }
}
