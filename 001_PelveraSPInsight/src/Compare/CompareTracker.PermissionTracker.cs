/*
 * Nests a permission tracker inside CompareTracker that keeps a reference to the CompareTracker it
 * is given, and declares BasicTracker as an empty partial here.
 */
using System;
using Pelvera.SPInsight.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using DataModels = Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class BasicTracker : ITracker, IDisposable
        {
        }
        internal partial class PermissionTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Set once by the constructor to the owning CompareTracker.
            /// </summary>
            private CompareTracker trackerBase;
            /// <summary>
            /// Stores the argument as passed, with no null check, so a null owner is kept as null.
            /// </summary>
            public PermissionTracker(CompareTracker trackerBase)
            {
                this.trackerBase = trackerBase;
            }

            /// <summary>
            /// Empty body, so disposing this tracker releases nothing and leaves the owning
            /// CompareTracker undisposed.
            /// </summary>
            public void Dispose()
            {
            }
        }
    }
}
