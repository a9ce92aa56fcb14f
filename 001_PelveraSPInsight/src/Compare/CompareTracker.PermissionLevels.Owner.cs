using System;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        /// <summary>
        /// The permission-level tracker's link to its owner, apart from its Load/TrackChanges piece
        /// (CompareTracker.OtherVersion.PermissionLevels.cs) so that TrackSitePermissionLevels
        /// (CompareTracker.PermissionLevels.Show.cs) builds
        /// without it.
        /// </summary>
        internal partial class PermissionLevelTracker : ITracker, IDisposable
        {
            private CompareTracker trackerBase;

            public PermissionLevelTracker(CompareTracker trackerBase)
            {
                this.trackerBase = trackerBase;
            }

            public void Dispose()
            {
            }
        }
    }
}
