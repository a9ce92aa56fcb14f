/*
 * Nested user tracker that keeps a reference to its owning CompareTracker, supplied through the
 * constructor.
 */
using System;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class UserTracker : ITracker, IDisposable
        {
            private CompareTracker tracker;
            public UserTracker(CompareTracker trackerBase)
            {
                this.tracker = trackerBase;
            }
            /// <summary>
            /// Empty, so disposing this tracker releases nothing and does not dispose the owning
            /// CompareTracker it references.
            /// </summary>
            public void Dispose()
            {
            }
        }
    }
}
