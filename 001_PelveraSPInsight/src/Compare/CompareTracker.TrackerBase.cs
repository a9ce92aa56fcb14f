/*
 * Declares two trackers nested in CompareTracker; TrackerBase keeps the CompareTracker instance it
 * is built with, and its Dispose releases nothing.
 */
using System;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class ChangeTracker : ITracker, IDisposable
        {
        }

        internal partial class TrackerBase : ITracker, IDisposable
        {
            private CompareTracker compareTracker;

            /// <summary>
            /// The parameter is a CompareTracker despite its name, and it is stored without a null
            /// check.
            /// </summary>
            public TrackerBase(CompareTracker trackerBase)
            {
                compareTracker = trackerBase;
            }

            public void Dispose()
            {
            }
        }
    }
}
