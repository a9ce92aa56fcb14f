using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Compare.ViewModels;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        /// <summary>The compare results gathered per node kind while the trackers build the tree grid.</summary>
        internal CompareResultManager compResultMgr = new CompareResultManager();

        /// <summary>How FarmFeatureTracker matches feature definitions across jobs (Top: by Id).</summary>
        internal ListYPos _featureCompareMode = ListYPos.Top;

        internal class CompareResultManager
        {
            /// <summary>One entry per site collection row of the result tree (SiteCollectionCompareTracker.TrackChanges).</summary>
            public List<CompareSiteCollectionViewModel> SiteCollectionNodeList = new List<CompareSiteCollectionViewModel>();
        }

        internal partial class LocalCompareWebLevel
        {
            /// <summary>
            /// Shows the list differences that Load wrote to the SourceLists/TargetLists tables,
            /// through the list tracker that reads those tables into the tree grid.
            /// </summary>
            public Task TrackChanges()
            {
                return new ListTracker(this.trackerBase).TrackChangesAsync();
            }
        }
    }
}
