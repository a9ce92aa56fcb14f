namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    using System;
    using System.ComponentModel;
    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// Represents a viewmodel over the site column viewmodel in order to export the site columns in the comparer.
    /// </summary>
    internal class CompareSiteColumnExportViewModel
    {

        #region Properties

        /// <summary>
        /// Gets or sets Site ColumnName
        /// </summary>
        [DisplayName("Site Column")]
        public string SiteColumnName { get; set; }

        #endregion Properties

        #region Constructors
        /// <summary>
        /// Leaves SiteColumnName null.
        /// </summary>
        public CompareSiteColumnExportViewModel()
        {

        }

        /// <summary>
        /// Constructs an instance Site Column export viewmodel
        /// </summary>
        /// <param name="compareSite">Site Column</param>
        public CompareSiteColumnExportViewModel(CompareSiteColumnViewModel compareSite)
        {
            // A null source leaves SiteColumnName null. Exceptions are logged and the object is
            // still created.
            try
            {
                if (compareSite != null)
                {
                    SiteColumnName = compareSite.SiteColumnName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareSiteColumnExportViewModel", "CompareSiteColumnExportViewModel", ex);
            }
        }

        #endregion Constructors
    }
}
