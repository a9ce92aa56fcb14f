using System;
using System.Linq;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        /// <summary>
        /// The two jobs a site load pairs (SiteTracker.LoadSites): the primary job and the first job compared
        /// with it, from the compare's job nodes. 0 where there is no such job.
        /// </summary>
        internal JobPair jobPair
        {
            get
            {
                return new JobPair
                {
                    primaryJobID = nodeInfoList.Where(m => m.IsPrimary).Select(m => m.JobId).FirstOrDefault(),
                    jobId = nodeInfoList.Where(m => !m.IsPrimary).Select(m => m.JobId).FirstOrDefault()
                };
            }
        }

        /// <summary>
        /// The base site of a compare scoped to a server relative URL: the primary job's web with
        /// the shortest server relative URL, or null before the webs are loaded.
        /// </summary>
        internal Web baseWeb
        {
            get
            {
                int primaryJobID = jobPair.primaryJobID;
                return compareDataModelWebs.Where(m => m.JobId == primaryJobID && m.ServerRelativeUrl != null).OrderBy(m => m.ServerRelativeUrl.Length).FirstOrDefault();
            }
        }

        internal class JobPair
        {
            public int jobId;
            public int primaryJobID;
        }

        internal partial class ListTracker
        {
            #region Construction
            private CompareTracker tracker;

            /// <summary>
            /// Keeps a back-reference to the owning CompareTracker, because every step here reads
            /// and writes that tracker's connection, exchanges, credentials and result collections
            /// instead of holding its own state.
            /// </summary>
            public ListTracker(CompareTracker trackerBase)
            {
                tracker = trackerBase;
            }

            #endregion

            public void Dispose()
            {
            }
        }
    }
}

