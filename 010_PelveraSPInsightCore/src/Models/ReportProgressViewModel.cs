/*
 * Mutable holder for a report's name, task type, progress text, job id and percentage, each
 * property mapped to one private field with no checks or notifications.
 */
using System.Runtime.CompilerServices;

namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// Class to hold Report's info, useful when displaying report progress page.
    /// </summary>
    public class ReportProgressViewModel 
    {
        private string strReportName;
        private string strTaskType;
        /// <summary>
        /// Progress as free text, independent of the numeric percentage.
        /// </summary>
        private string strProgress;
        private int intJobID;
        private double dblPercentage;
        private string strPercentageInString;

        public string reportName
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

        public string taskType
        {
            get
            {
                return strTaskType;
            }
            set
            {
                strTaskType = value;
            }
        }

        public string progress
        {
            get
            {
                return strProgress;
            }
            set
            {
                strProgress = value;
            }
        }

        public int jobId 
        {
            get
            {
                return intJobID;
            }
            set
            {
                intJobID = value;
            }
        }

        /// <summary>
        /// stores percentage value.
        /// </summary>
        public double percentage
        {
            // Setting percentage never updates percentageInString: after setting 45.5 the text
            // still holds whatever was last assigned, so callers must set both.
            get
            {
                return dblPercentage;
            }
            set
            {
                dblPercentage = value;
            }
        
        }

        /// <summary>
        /// stores percentage value in string format.
        /// </summary>
        public string percentageInString
        {
            // Formatting is left to the caller; the getter returns exactly the stored string, or
            // null if it was never set.
            get
            {
                return strPercentageInString;
            }
            set
            {
                strPercentageInString = value;
            }
        }
    }
}
