namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    using System;
    using System.ComponentModel;
    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// Represents a viewmodel over the group viewmodel in order to export the site groups in the comparer.
    /// </summary>
    internal class CompareSiteGroupExportViewModel
    {

        #region Properties

        /// <summary>
        /// Gets or sets Site GroupName
        /// </summary>
        [DisplayName("Site Group")]
        public string SiteGroupName { get; set; }


        #endregion Properties

        #region Constructors

        /// <summary>
        /// Leaves SiteGroupName null.
        /// </summary>
        public CompareSiteGroupExportViewModel()
        {

        }

        /// <summary>
        /// Constructs an instance Site Group export viewmodel
        /// </summary>
        /// <param name="compareSite">Site Group</param>
        public CompareSiteGroupExportViewModel(CompareGroupViewModel compareSite)
        {
            // A null source leaves SiteGroupName null. Exceptions are logged and the object is
            // still created.
            try
            {
                if (compareSite != null)
                {
                    SiteGroupName = compareSite.SiteGroupName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareSiteGroupExportViewModel", "CompareSiteGroupExportViewModel", ex);
            }
        }

        #endregion Constructors
    }
}
