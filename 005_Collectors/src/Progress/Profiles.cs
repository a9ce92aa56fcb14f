using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Progress
{
    /// <summary>
    /// Web, list and item counts for one site. The "remaining" values are stored as given and are
    /// not derived from the other counts.
    /// </summary>
    internal class SiteProgress : IDisposable
    {
        /// <summary>
        /// The constructor
        /// </summary>
        public SiteProgress(string siteStatus, ulong websToProcess, ulong websProcessed, ulong websRemaining, ulong listToProcess, ulong listsProcessed, ulong listsRemaining, ulong listItemsToProcess, ulong listItemsProcessed, ulong listItemsRemaining, string siteStartTime)
        {
            // The start time argument is never stored.
            this.siteStatus = siteStatus;
            this.websToProcess = websToProcess;
            this.websProcessed = websProcessed;
            this.websRemaining = websRemaining;
            this.listsToProcess = listToProcess;
            this.listsProcessed = listsProcessed;
            this.listsRemaining = listsRemaining;
            this.listItemsToProcess = listItemsToProcess;
            this.listItemsProcessed = listItemsProcessed;
            this.listItemsRemaining = listItemsRemaining;
        }

        /// <summary>
        /// An empty constructor required for Serialization
        /// </summary>
        public SiteProgress()
        {
        }

        private bool isSource;

        /// <summary>
        /// The name of the site link as displayed
        /// </summary>
        private string siteUrl;

        /// <summary>
        /// Status of the site which is showed while migration
        /// </summary>
        private string siteStatus;

        /// <summary>
        /// No of Webs to process in a site
        /// </summary>
        private ulong websToProcess;

        /// <summary>
        /// No of Webs completed in a site
        /// </summary>
        private ulong websProcessed;

        /// <summary>
        /// No of Webs remaining in a site
        /// </summary>
        private ulong websRemaining;

        /// <summary>
        /// No of Lists to process in a site
        /// </summary>
        private ulong listsToProcess;

        /// <summary>
        /// No of Lists completed in a site
        /// </summary>
        private ulong listsProcessed;

        /// <summary>
        /// No of Lists remaining in a site
        /// </summary>
        private ulong listsRemaining;

        /// <summary>
        /// No of List items to process in a site
        /// </summary>
        private ulong listItemsToProcess;

        /// <summary>
        /// No of List items completed in a site
        /// </summary>
        private ulong listItemsProcessed;

        /// <summary>
        /// No of Lists items remaining in a site
        /// </summary>
        private ulong listItemsRemaining;
        /// <summary>
        /// This attribute only affects DataContract serializers; XmlSerializer ignores it.
        /// </summary>
        [IgnoreDataMember]
        private string startTime;
        [IgnoreDataMember]
        private int progress;
        [IgnoreDataMember]
        private int jobId;
        [IgnoreDataMember]
        private string name;

        /// <summary>
        /// Status of the site which is showed while migration
        /// </summary>
        public string SiteStatus
        {
            get
            {
                return siteStatus;
            }
            set
            {
                siteStatus = value;
            }
        }

        /// <summary>
        /// No of Webs to process in a site
        /// </summary>
        public ulong WebsToProcess
        {
            get { return websToProcess; }
            set { websToProcess = value; }
        }

        /// <summary>
        /// No of Webs completed in a site
        /// </summary>
        public ulong WebsProcessed
        {
            get { return websProcessed; }
            set { websProcessed = value; }
        }

        /// <summary>
        /// No of Webs remaining in a site
        /// </summary>
        public ulong WebsRemaining
        {
            get { return websRemaining; }
            set { websRemaining = value; }
        }

        /// <summary>
        /// No of Lists to process in a site
        /// </summary>
        public ulong ListsToProcess
        {
            get { return listsToProcess; }
            set { listsToProcess = value; }
        }

        /// <summary>
        /// No of Lists completed in a site
        /// </summary>
        public ulong ListsProcessed
        {
            get { return listsProcessed; }
            set { listsProcessed = value; }
        }

        /// <summary>
        /// No of Lists remaining in a site
        /// </summary>
        public ulong ListsRemaining
        {
            get { return listsRemaining; }
            set { listsRemaining = value; }
        }

        /// <summary>
        /// No of List items to process in a site
        /// </summary>
        public ulong ListItemsToProcess
        {
            get { return listItemsToProcess; }
            set { listItemsToProcess = value; }
        }

        /// <summary>
        /// No of List items completed in a site
        /// </summary>
        public ulong ListItemsProcessed
        {
            get { return listItemsProcessed; }
            set { listItemsProcessed = value; }
        }

        /// <summary>
        /// No of Lists items remaining in a site
        /// </summary>
        public ulong ListItemsRemaining
        {
            get { return listItemsRemaining; }
            set { listItemsRemaining = value; }
        }
        /// <summary>
        /// Holds nothing unmanaged, so Dispose is empty; it exists so the class can be used in
        /// using blocks.
        /// </summary>
        public void Dispose()
        {
            return;
        }
    }


    /// <summary>
    /// This class holds the single site progress like worksheet like progress in web listview
    /// </summary>
    internal class SiteJob : IDisposable
    {
        /// <summary>
        /// Specifies whether the site is source and false for destination
        /// </summary>
        private bool isSource;

        /// <summary>
        /// The name of the site link as displayed
        /// </summary>
        private string siteUrl;

        /// <summary>
        /// Status of that site
        /// </summary>
        private string siteStatus;

        /// <summary>
        /// No of items to process in a given site
        /// </summary>
        private ulong itemsToProcess;

        /// <summary>
        /// No of items processed in a given site
        /// </summary>
        private ulong itemsProcessed;

        /// <summary>
        /// No of items remaining in a given site
        /// </summary>
        private ulong itemsRemaining;
        /// <summary>
        /// Start time, progress and name are excluded from data-contract serialization, but jobId
        /// is not.
        /// </summary>
        [IgnoreDataMember]
        private string startTime;

        [IgnoreDataMember]
        private int progress;

        /// <summary>
        /// JobId for uniquly identifying a row in Dictionary
        /// </summary>
        private int jobId;
        [IgnoreDataMember]
        private string name;

        public bool IsSource
        {
            get { return isSource; }
            set { isSource = value; }
        }

        public int JobId
        {
            get { return jobId; }
            set { jobId = value; }
        }

        /// <summary>
        /// The name of the site link as displayed
        /// </summary>
        public string SiteUrl
        {
            get
            {
                return siteUrl;
            }
            set
            {
                siteUrl = value;
            }
        }

        /// <summary>
        /// Start time of the migration
        /// </summary>
        public string StartTime
        {
            get
            {
                return startTime;
            }
            set
            {
                startTime = value;
            }
        }

        /// <summary>
        /// Status of that site
        /// </summary>
        public string SiteStatus
        {
            get
            {
                return siteStatus;
            }
            set
            {
                siteStatus = value;
            }
        }

        /// <summary>
        /// No of items to process in a given site
        /// </summary>
        public ulong ItemsToProcess
        {
            get { return itemsToProcess; }
            set { itemsToProcess = value; }
        }

        /// <summary>
        /// Holds the value of site progress in percentage
        /// </summary>
        public int Progress
        {
            get
            {
                return progress;
            }
            set
            {
                progress = value;
            }
        }

        /// <summary>
        /// No of items processed in a given site
        /// </summary>
        public ulong ItemsProcessed
        {
            get { return itemsProcessed; }
            set { itemsProcessed = value; }
        }

        /// <summary>
        /// No of items remaining in a given site
        /// </summary>
        public ulong ItemsRemaining
        {
            get { return itemsRemaining; }
            set { itemsRemaining = value; }
        }
        [IgnoreDataMember]
        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        /// <summary>
        /// Values are copied as given, so the counts are not checked against each other and
        /// progress is not clamped to 0–100.
        /// </summary>
        public SiteJob(bool isSource, string siteText, string siteStatus, ulong siteItemsToProcess, ulong siteItemsProcessed, ulong siteItemsRemaining, string siteStartTime, int siteProgress, int jobId, string sharepointObjectName)
        {
            this.isSource = isSource;
            siteUrl = siteText;
            this.siteStatus = siteStatus;
            itemsToProcess = siteItemsToProcess;
            itemsProcessed = siteItemsProcessed;
            itemsRemaining = siteItemsRemaining;
            startTime = siteStartTime;
            progress = siteProgress;
            this.jobId = jobId;
            name = sharepointObjectName;
        }

        public void Dispose()
        {
            return;
        }
    }
}
