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
        SameOnly,
        // Members the callers in 001, 004 and 010 use.
        ADDED,
        Added,
        AfterOnly,
        All,
        AllTrackChanges,
        BeforeOnly,
        Changed,
        Column,
        Deleted,
        DeletedGroup,
        Difference,
        Differences,
        Different,
        ExistsUnExists,
        Items,
        ItemsCountsOnly,
        Left,
        MatchDifference,
        MatchNoDifference,
        Matching,
        Missing,
        MissingInSource,
        MissingInTarget,
        Modified,
        ModifiedAndNewSite,
        New,
        NotApplicable,
        NotInSource,
        OnlySource,
        OnlyTarget,
        Property,
        REMOVED,
        Renamed,
        Right,
        RunningSite,
        SAME,
        Same,
        SameItems,
        ShowAll,
        ShowConflict,
        ShowDifferences,
        ShowNewItems,
        ShowUnchanged,
        ShowUnprocessedDifferences,
        SiteDeleted,
        SiteNew,
        Source,
        SourceLists,
        Target,
        UPDATED,
        UnModified,
        Workflow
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
