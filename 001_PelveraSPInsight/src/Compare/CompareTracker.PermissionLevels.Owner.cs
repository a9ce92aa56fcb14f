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
        internal partial class ah : ITracker, IDisposable
        {
            private CompareTracker trackerBase;

            public ah(CompareTracker trackerBase)
            {
                this.trackerBase = trackerBase;
            }

            public void Dispose()
            {
            }
        }
    }
}
