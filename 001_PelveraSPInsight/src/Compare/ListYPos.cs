namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// How the farm feature compare (CompareTracker.FarmFeatureTracker) lines up feature
    /// definitions across jobs: Top matches them by Id, Bottom by Name.
    /// </summary>
    public enum ListYPos
    {
        Top,
        Bottom
    }
}
