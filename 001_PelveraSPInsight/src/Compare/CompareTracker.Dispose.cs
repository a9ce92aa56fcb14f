using System;

namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// The Dispose each tracker owes as an ITracker. These trackers open their SharePointContext
    /// in using blocks and keep no other resource, so there is nothing left to release here.
    /// </summary>
    public partial class CompareTracker
    {
        internal partial class AuxiliaryTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class BasicTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class ChangeTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class CompareSiteContentTypes
        {
            public void Dispose()
            {
            }
        }
        internal partial class CompareSiteWorkflowWorker
        {
            public void Dispose()
            {
            }
        }
        internal partial class CompareTrackerHandler
        {
            public void Dispose()
            {
            }
        }
        internal partial class CompareTrackerListViewTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class ContentModelManager
        {
            public void Dispose()
            {
            }
        }
        internal partial class ContentTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class DifferentHiveTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class EventReceiverTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class FarmFeatureTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class GroupTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class ListColumn
        {
            public void Dispose()
            {
            }
        }
        internal partial class ListColumnTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class ListContentWithMetadataTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class ListFormTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class ListPermissionTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class ListTemplateTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class ListWorkflowTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class SiteUserResultTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class SiteCollectionTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class SiteColumnTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class TargetListContentTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class TrackBase
        {
            public void Dispose()
            {
            }
        }
        internal partial class Tracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class TrackerView
        {
            public void Dispose()
            {
            }
        }
        internal partial class UserCustomActionTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class SitePermissionLoader
        {
            public void Dispose()
            {
            }
        }
        internal partial class SiteWebPartLoader
        {
            public void Dispose()
            {
            }
        }
        internal partial class ListContentTypeResultTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class UserCustomActionResultTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class ListWorkflowLoader
        {
            public void Dispose()
            {
            }
        }
        internal partial class SiteContentTypeResultTracker
        {
            public void Dispose()
            {
            }
        }
        internal partial class SiteTracker
        {
            public void Dispose()
            {
            }
        }
    }
}
