namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;

    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// List view viewmodel to export the list views in comparer.
    /// </summary>
    internal class CompareListViewExportViewModel
    {
        #region Properties

        /// <summary>
        /// List View Url.
        /// </summary>
        [DisplayName("List View Name")]
        public string ColumnName { get; set; }
        #endregion Properties
        #region Constructors

        /// <summary>
        /// Construct an instance of  the list view export viewmodel.
        /// </summary>
        /// <param name="comparelist">List view</param>
        public CompareListViewExportViewModel(CompareListViewViewModel comparelist)
        {
            // A null source leaves ColumnName null. Exceptions are logged and the object is still
            // created.
            try
            {
                if (comparelist != null)
                {
                    ColumnName = comparelist.ListViewUrl;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareListViewExportViewModel", "CompareListViewExportViewModel", ex);
            }

        }

        /// <summary>
        /// Leaves ColumnName null.
        /// </summary>
        public CompareListViewExportViewModel()
        {

        }
        #endregion Constructors

    }
}
