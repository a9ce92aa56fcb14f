/*
 * Holds the progress state of one side of a compare run: site and list counts as strings, a start
 * time, an integer progress value, a display name and the job id. The constructor copies its
 * arguments into public fields, SiteStatus wraps _siteStatus, and Dispose releases nothing.
 */
using System;

namespace Pelvera.SPInsight.Core.Models
{
    public class CompareTaskRunner : IDisposable
    {
        /// <summary>
        /// Not set by the constructor, so _actionName, _sourceText and _destinationText stay null
        /// until assigned directly.
        /// </summary>
        public string _actionName;

        public string _sourceText;      

        public string _name;

        public string _destinationText;     

        public bool _isSource;

        public string _siteText;

        public string _siteStatus;

        public string _siteItemsToProcess;

        public string _siteItemsProcessed;

        public string _siteItemsRemaining;

        public string _listToProcess;

        public string _listItemsToProcess;

        public string _listRemaining;

        public string _listItemsRemaining;

        public string _listProcessed;

        public string _listItemsProcessed;

        public string _siteStartTime;

        public int _siteProgress;

        public int _jobId;

        /// <summary>
        /// Static, so one value is shared by every instance; it is separate storage from
        /// CompareModel.CanAdd.
        /// </summary>
        public static bool CanAdd
        {
            get;
            set;
        }

        public string SiteStatus
        {
            get
            {
                return _siteStatus;
            }
            set
            {
                _siteStatus = value;
            }
        }

        /// <summary>
        /// The list arguments come in the order list, list processed, list remaining, then list
        /// items in the same pattern; they are all strings, so swapping two compiles and shows the
        /// wrong count.
        /// </summary>
        public CompareTaskRunner(bool isSource, string siteText, string siteStatus, string siteItemsToProcess, string siteItemsProcessed, string siteItemsRemaining,string listToProcess, string listProcessed, string listRemaining, string listItemToProcess, string listItemProcessed, string listItemRemaining, string siteStartTime, int siteProgress,string name,int jobId)
        {
            this._isSource = isSource;
            this._siteText = siteText;
            this._siteStatus = siteStatus;
            this._siteItemsToProcess = siteItemsToProcess;
            this._siteItemsProcessed = siteItemsProcessed;
            this._siteItemsRemaining = siteItemsRemaining;
           
            this._listToProcess = listToProcess;
            this._listProcessed = listProcessed;
            this._listRemaining = listRemaining;
            this._listItemsToProcess = listItemToProcess;            
            this._listItemsProcessed = listItemProcessed;
            this._listItemsRemaining = listItemRemaining;
            this._siteStartTime = siteStartTime;
            this._siteProgress = siteProgress;
            this._name = name;
            this._jobId = jobId;
        }


        public void Dispose()
        {
        }
    }
}
