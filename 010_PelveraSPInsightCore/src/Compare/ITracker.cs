namespace Pelvera.SPInsight.Core.Compare
{
    /// <summary>
    /// Type of Change
    /// </summary>
    public enum ShowTrackChangesType
    {
        /// <summary>
        /// Information exists only in Source
        /// </summary>
        SourceOnly,

        /// <summary>
        /// Inforamtion exists only in Target
        /// </summary>
        TargetOnly,

        /// <summary>
        /// Information exists in both and different
        /// </summary>
        DifferentOnly,

        /// <summary>
        /// Information exists in both and are same
        /// </summary>
        SameOnly
    }

    /// <summary>
    /// Interface defined for Tracker objects
    /// </summary>
    public interface ITracker
    {
        /// <summary>
        /// Track Changes of Compare Items
        /// </summary>
        void TrackChanges();
    }
}
