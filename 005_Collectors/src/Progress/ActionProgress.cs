/*
 * Plain data holder for the progress of one named action: two percentages, a URL and a job id, all
 * kept as strings and each exposed through a get/set property.
 */
using System;
using System.Runtime.Serialization;

namespace Progress
{
    internal class ActionProgress
    {
        private string percentage;
        private string overAllPercentage;
        /// <summary>
        /// The IgnoreDataMember attribute is on the private field, not on the public JobId
        /// property.
        /// </summary>
        [IgnoreDataMember]
        private string jobId;
        private string actionName;
        private string destinationUrl;

        public string ActionName
        {
            get { return actionName; }
            set { actionName = value; }
        }

        public string Percentage
        {
            get { return percentage; }
            set { percentage = value; }
        }

        public string DestinationUrl
        {
            get { return destinationUrl; }
            set { destinationUrl = value; }
        }

        public string OverAllPercentage
        {
            get { return overAllPercentage; }
            set { overAllPercentage = value; }
        }

        public string JobId
        {
            get { return jobId; }
            set { jobId = value; }
        }

        /// <summary>
        /// The SourceUrl argument is stored as destinationUrl and read back through DestinationUrl.
        /// </summary>
        public ActionProgress(string ActionName, string Percentage, string SourceUrl, string OverAllPercentage, string JobId)
        {
            actionName = ActionName;
            percentage = Percentage;
            overAllPercentage = OverAllPercentage;
            destinationUrl = SourceUrl;
            jobId = JobId;
        }
    }
}
