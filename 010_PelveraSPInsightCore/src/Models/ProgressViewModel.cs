/*
 * Mutable holder for one report's progress display: report name, site text and status, item counts
 * as strings, an integer progress value and the job id. Each property reads and writes one private
 * field with no checks and no change notification, so callers keep the values consistent
 * themselves.
 */
using System.Runtime.CompilerServices;

namespace Pelvera.SPInsight.Core.Models
{
    public class ProgressViewModel
    {

        private string strReportName;
        private string strSiteText;
        private string strSiteStatus;
        private string strItemsValue;
        private string strItemsProcessed;
        private string strItemsRemaining;
        private int intProgressValue;
        private int intJobId;
        public string SiteStatus
        {
            get 
            {
                return strSiteStatus;
            }
            set
            {
                strSiteStatus = value;
            }
        }

        public string SiteText
        {
            get
            {
                return strSiteText;
            }
            set
            {
                strSiteText = value;
            }
        }

        public string ReportName
        {
            get
            {
                return strReportName;
            }
            set
            {
                strReportName = value;
            }
        }

        /// <summary>
        /// Backed by strItemsValue; the field name does not match the property name.
        /// </summary>
        public string ItemsToProcess
        {
            get
            {
                return strItemsValue;
            }
            set
            {
                strItemsValue = value;
            }
        }

        /// <summary>
        /// The counts are strings, so nothing here checks that processed plus remaining equals the
        /// items to process; with 100 to process and 40 processed, the caller must set remaining to
        /// 60 itself.
        /// </summary>
        public string ItemsProcessed
        {
            get
            {
                return strItemsProcessed;
            }
            set
            {
                strItemsProcessed = value;
            }
        }

        public string ItemsRemaining
        {
            get
            {
                return strItemsRemaining;
            }
            set
            {
                strItemsRemaining = value;
            }
        }

        public int JobId
        {
            get
            {
                return intJobId;
            }
            set
            {
                intJobId = value;
            }
        }

        /// <summary>
        /// Stored exactly as given, with no clamping to any range.
        /// </summary>
        public int ProgressValue
        {
            get
            {
                return intProgressValue;
            }
            set
            {
                intProgressValue = value;
            }
        }
    }
}
