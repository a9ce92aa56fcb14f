namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;

    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// List permission viewmodel to export the list permissions in comparer.
    /// </summary>
    internal class CompareListPermissionExportViewModel
    {
        #region Properties

        /// <summary>
        /// List Permission.
        /// </summary>
        [DisplayName("List Permission Name")]
        public string ColumnName { get; set; }
        #endregion Properties
        #region Constructors

        /// <summary>
        /// Construct an instance of  the list permission export viewmodel.
        /// </summary>
        /// <param name="comparelist">List permission</param>
        public CompareListPermissionExportViewModel(CompareListPermissionViewModel comparelist)
        {
            // A null source leaves ColumnName null. Exceptions are logged and the object is still
            // created.
            try
            {
                if (comparelist != null)
                {
                    ColumnName = comparelist.ListPermissionName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareListPermissionExportViewModel", "CompareListPermissionExportViewModel", ex);
            }

        }

        /// <summary>
        /// Leaves ColumnName null.
        /// </summary>
        public CompareListPermissionExportViewModel()
        {

        }
        #endregion Constructors

    }
}
