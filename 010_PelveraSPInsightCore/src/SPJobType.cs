namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// What a job was run for: an inventory scan or one side of a compare.
    /// </summary>
    public enum SPJobType
    {
        Inventory = 0,
        Compare = 1
    }
}
