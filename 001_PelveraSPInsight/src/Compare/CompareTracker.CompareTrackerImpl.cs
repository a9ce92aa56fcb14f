/*
 * Implements ITracker inside CompareTracker and holds the owning tracker. Load and TrackChanges
 * have empty bodies, so each returns an already completed task.
 */
using System;
using System.Threading.Tasks;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class CompareTrackerImpl : ITracker, IDisposable
        {
            private CompareTracker tracker;

            /// <summary>
            /// The owner is stored without a null check, so a null argument is kept as given.
            /// </summary>
            public CompareTrackerImpl(CompareTracker trackerBase)
            {
                tracker = trackerBase;
            }

            public void Dispose() { }
            public async Task Load()
            {
            }

            public async Task TrackChanges()
            {
            }
        }
    }
}
