/*
 * Holds the nested list event receiver tracker's link back to the compare tracker that creates it,
 * set once at construction.
 */
namespace Pelvera.SPInsight.Compare
{
    using System;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Core.Compare.DataModels;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Core.Models.DataModels;

    public partial class CompareTracker : IDisposable
    {
        internal partial class ListEventReceiverTracker : ITracker, IDisposable
        {
            /// <summary>
            /// A null argument is stored unchecked.
            /// </summary>
            private CompareTracker compareTracker;

            public ListEventReceiverTracker(CompareTracker trackerBase)
            {
                this.compareTracker = trackerBase;
            }

            /// <summary>
            /// Has no effect, so the owner reference stays set.
            /// </summary>
            public void Dispose()
            {
            }
        }
    }
}
