using System;

namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// The link back to the owning CompareTracker, under the name each tracker's pieces use for it.
    /// </summary>
    public partial class CompareTracker
    {
        internal partial class CompareSiteContentTypes
        {
            private CompareTracker m_tracker;

            public CompareSiteContentTypes(CompareTracker trackerBase)
            {
                m_tracker = trackerBase;
            }
        }

        internal partial class CompareSiteWorkflowWorker
        {
            private CompareTracker compareTracker;

            public CompareSiteWorkflowWorker(CompareTracker trackerBase)
            {
                compareTracker = trackerBase;
            }
        }

        internal partial class CompareTrackerListViewTracker
        {
            private CompareTracker _form;

            public CompareTrackerListViewTracker(CompareTracker trackerBase)
            {
                _form = trackerBase;
            }
        }

        internal partial class DifferentHiveTracker
        {
            private CompareTracker owner;

            public DifferentHiveTracker(CompareTracker trackerBase)
            {
                owner = trackerBase;
            }
        }

        internal partial class EventReceiverTracker
        {
            private CompareTracker IntoBase;

            public EventReceiverTracker(CompareTracker trackerBase)
            {
                IntoBase = trackerBase;
            }
        }

        internal partial class FarmFeatureTracker
        {
            private CompareTracker _compareTracker;

            public FarmFeatureTracker(CompareTracker trackerBase)
            {
                _compareTracker = trackerBase;
            }
        }

        internal partial class GroupTracker
        {
            private CompareTracker tracker;

            public GroupTracker(CompareTracker trackerBase)
            {
                tracker = trackerBase;
            }
        }

        internal partial class ListColumn
        {
            private CompareTracker _jobInfo;

            public ListColumn(CompareTracker trackerBase)
            {
                _jobInfo = trackerBase;
            }
        }

        internal partial class ListColumnTracker
        {
            private CompareTracker ownerTracker;

            public ListColumnTracker(CompareTracker trackerBase)
            {
                ownerTracker = trackerBase;
            }
        }

        internal partial class ListContentWithMetadataTracker
        {
            private CompareTracker m_referenceFetcher;

            public ListContentWithMetadataTracker(CompareTracker trackerBase)
            {
                m_referenceFetcher = trackerBase;
            }
        }

        internal partial class ListFormTracker
        {
            private CompareTracker _liveCompareForm;

            public ListFormTracker(CompareTracker trackerBase)
            {
                _liveCompareForm = trackerBase;
            }
        }

        internal partial class ListPermissionTracker
        {
            private CompareTracker _form;

            public ListPermissionTracker(CompareTracker trackerBase)
            {
                _form = trackerBase;
            }
        }

        internal partial class ListTemplateTracker
        {
            private CompareTracker parentFrm;

            public ListTemplateTracker(CompareTracker trackerBase)
            {
                parentFrm = trackerBase;
            }
        }

        internal partial class ListWorkflowTracker
        {
            private CompareTracker compareForm;

            public ListWorkflowTracker(CompareTracker trackerBase)
            {
                compareForm = trackerBase;
            }
        }

        internal partial class SiteUserResultTracker
        {
            private CompareTracker ownerTracker;

            public SiteUserResultTracker(CompareTracker trackerBase)
            {
                ownerTracker = trackerBase;
            }
        }

        internal partial class SiteCollectionTracker
        {
            private CompareTracker _compareTracker;

            public SiteCollectionTracker(CompareTracker trackerBase)
            {
                _compareTracker = trackerBase;
            }
        }

        internal partial class SiteColumnTracker
        {
            private CompareTracker sourceParameter;

            public SiteColumnTracker(CompareTracker trackerBase)
            {
                sourceParameter = trackerBase;
            }
        }

        internal partial class TrackBase
        {
            private CompareTracker _agent;

            public TrackBase(CompareTracker trackerBase)
            {
                _agent = trackerBase;
            }
        }

        internal partial class Tracker
        {
            private CompareTracker trackerForm;

            public Tracker(CompareTracker trackerBase)
            {
                trackerForm = trackerBase;
            }
        }

        internal partial class TrackerView
        {
            private CompareTracker _owner;

            public TrackerView(CompareTracker trackerBase)
            {
                _owner = trackerBase;
            }
        }

        internal partial class UserCustomActionTracker
        {
            private CompareTracker _compare;

            public UserCustomActionTracker(CompareTracker trackerBase)
            {
                _compare = trackerBase;
            }
        }

        internal partial class SitePermissionLoader
        {
            private CompareTracker ownerTracker;

            public SitePermissionLoader(CompareTracker trackerBase)
            {
                ownerTracker = trackerBase;
            }
        }

        internal partial class SiteWebPartLoader
        {
            private CompareTracker fun;

            public SiteWebPartLoader(CompareTracker trackerBase)
            {
                fun = trackerBase;
            }
        }

        internal partial class ListContentTypeResultTracker
        {
            private CompareTracker ownerTracker;

            public ListContentTypeResultTracker(CompareTracker trackerBase)
            {
                ownerTracker = trackerBase;
            }
        }

        internal partial class UserCustomActionResultTracker
        {
            private CompareTracker ownerTracker;

            public UserCustomActionResultTracker(CompareTracker trackerBase)
            {
                ownerTracker = trackerBase;
            }
        }

        internal partial class SiteContentTypeResultTracker
        {
            private CompareTracker ownerTracker;

            public SiteContentTypeResultTracker(CompareTracker trackerBase)
            {
                ownerTracker = trackerBase;
            }
        }

        internal partial class SiteTracker
        {
            private CompareTracker _compareTracker;

            public SiteTracker(CompareTracker trackerBase)
            {
                _compareTracker = trackerBase;
            }
        }
    }
}
