namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// The content type's own id (e.g. "0x0101..."), the key the list content type compare uses
    /// to pair a list's content types across jobs when both sides come from the same agent.
    /// </summary>
    public partial class ListContentType
    {
        public string Id { get; set; }
    }
}
