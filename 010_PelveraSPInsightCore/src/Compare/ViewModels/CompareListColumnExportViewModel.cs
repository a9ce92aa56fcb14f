namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;

    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// List column viewmodel to export the list columns in comparer.
    /// </summary>
    internal class CompareListColumnExportViewModel
    {

        #region Properties

        /// <summary>
        /// List column name.
        /// </summary>
        [DisplayName("List Column Name")]
        public string ColumnName { get; set; }
        #endregion Properties
        #region Constructors

        /// <summary>
        /// Construct an instance of  the list column export viewmodel.
        /// </summary>
        /// <param name="comparelist">List column</param>
        public CompareListColumnExportViewModel(CompareListColumnViewModel comparelist)
        {
            // A null source leaves ColumnName null. Exceptions are logged and the object is still
            // created.
            try
            {
                if (comparelist != null)
                {
                    ColumnName = comparelist.ListColumnName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareListColumnExportViewModel", "CompareListColumnExportViewModel", ex);
            }

        }

        /// <summary>
        /// Leaves ColumnName null.
        /// </summary>
        public CompareListColumnExportViewModel()
        {

        }
        #endregion Constructors

    }
}
