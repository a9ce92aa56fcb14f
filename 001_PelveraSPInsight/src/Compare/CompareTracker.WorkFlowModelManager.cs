/*
 * Declares two manager classes nested in CompareTracker; the workflow manager keeps a reference to
 * the tracker passed to it, and its Dispose releases nothing.
 */
using System;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class ContentModelManager : ITracker, IDisposable
        {
        }

        internal partial class WorkFlowModelManager : ITracker, IDisposable
        {
            /// <summary>
            /// Reference to the owning tracker, set by the constructor; Dispose does not dispose
            /// it.
            /// </summary>
            private CompareTracker trackerBase;
            public WorkFlowModelManager(CompareTracker trackerBase)
            {
                this.trackerBase = trackerBase;
            }
            public void Dispose()
            {
            }
        }
    }
}
