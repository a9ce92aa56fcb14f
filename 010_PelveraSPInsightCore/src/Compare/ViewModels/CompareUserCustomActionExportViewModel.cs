namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    using System;
    using System.ComponentModel;

    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// User custom action viewmodel to export the user custom actions in comparer.
    /// </summary>
    internal class CompareUserCustomActionExportViewModel
    {
        #region Properties

        /// <summary>
        /// User custom action name.
        /// </summary>
        [DisplayName("User Custom Action Name")]
        public string ColumnName { get; set; }
        #endregion Properties
        #region Constructors

        /// <summary>
        /// Construct an instance of  the user custom action export viewmodel.
        /// </summary>
        /// <param name="comparelist">User custom action</param>
        public CompareUserCustomActionExportViewModel(CompareUserCustomActionViewModel comparelist)
        {
            // A null source leaves ColumnName null. Errors are logged under the labels
            // "CompareListUserCustomActionViewModel".
            try
            {
                if (comparelist != null)
                {
                    ColumnName = comparelist.UserCustomActionName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareListUserCustomActionViewModel", "CompareListUserCustomActionViewModel", ex);
            }

        }

        /// <summary>
        /// Leaves ColumnName null.
        /// </summary>
        public CompareUserCustomActionExportViewModel()
        {

        }
        #endregion Constructors

    }
}
