/*
 * Nests ComparisonTracker inside CompareTracker and keeps a reference to the owning tracker passed
 * in at construction.
 */
using System;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Web = Pelvera.SPInsight.Core.Models.DataModels.Web;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        #region Comparison
        internal partial class ComparisonTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Set only by the constructor; it points back to the enclosing tracker.
            /// </summary>
            private CompareTracker compareTracker;

            public ComparisonTracker(CompareTracker trackerBase)
            {
                compareTracker = trackerBase;
            }

            /// <summary>
            /// The body is empty, so disposing leaves the owning CompareTracker untouched.
            /// </summary>
            public void Dispose()
            {
            }
        }
        #endregion
    }
}
