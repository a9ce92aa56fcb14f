namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;

    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// List form viewmodel to export the list forms in comparer.
    /// </summary>
    internal class CompareListFormExportViewModel
    {
        #region Properties

        /// <summary>
        /// List Form URL.
        /// </summary>
        [DisplayName("List Form Name")]
        public string ColumnName { get; set; }
        #endregion Properties
        #region Constructors

        /// <summary>
        /// Construct an instance of  the list form export viewmodel.
        /// </summary>
        /// <param name="comparelist">List form</param>
        public CompareListFormExportViewModel(CompareListFormViewModel comparelist)
        {
            // A null source leaves ColumnName null. Exceptions are logged and the object is still
            // created.
            try
            {
                if (comparelist != null)
                {
                    ColumnName = comparelist.ListFormUrl;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareListFormExportViewModel", "CompareListFormExportViewModel", ex);
            }

        }

        /// <summary>
        /// Leaves ColumnName null.
        /// </summary>
        public CompareListFormExportViewModel()
        {

        }
        #endregion Constructors
      
    }
}
