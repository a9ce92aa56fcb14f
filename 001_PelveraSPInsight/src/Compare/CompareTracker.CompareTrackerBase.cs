/*
 * Declares two nested tracker classes inside CompareTracker; CompareTrackerBase keeps a reference
 * to the CompareTracker it was created with.
 */
using System;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare.DataModels; 
using Pelvera.SPInsight.Core.Compare;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class CompareTrackerHandler : ITracker, IDisposable
        {
        }

        internal partial class CompareTrackerBase : ITracker, IDisposable
        {
            /// <summary>
            /// Set only by the constructor, which does no null check, so it holds whatever
            /// reference was passed in.
            /// </summary>
            private CompareTracker trackerBase;

            public CompareTrackerBase(CompareTracker trackerBase)
            {
                this.trackerBase = trackerBase;
            }

            /// <summary>
            /// Disposing releases nothing and leaves the stored tracker reference in place.
            /// </summary>
            public void Dispose()
            {
            }
        }
    }
}
