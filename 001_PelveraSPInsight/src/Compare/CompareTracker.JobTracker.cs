/*
 * Declares two trackers nested in CompareTracker: an empty TargetListContentTracker and a
 * JobTracker that only keeps a reference to the CompareTracker passed to its constructor.
 */
using System;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class TargetListContentTracker : ITracker
        {
        }

        internal partial class JobTracker : ITracker
        {
            private CompareTracker _trackerBase;

            public JobTracker(CompareTracker trackerBase)
            {
                _trackerBase = trackerBase;
            }

            /// <summary>
            /// Releases nothing; the only state is the parent reference, and the parent is not
            /// disposed here.
            /// </summary>
            public void Dispose()
            {

            }
        }
    }
}
