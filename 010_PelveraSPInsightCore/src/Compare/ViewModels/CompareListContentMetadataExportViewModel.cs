namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;

    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// List content metadata viewmodel to export the list content metadata in comparer.
    /// </summary>
    internal class CompareListContentMetadataExportViewModel
    {
        #region Properties

        /// <summary>
        /// List content metadata.
        /// </summary>
        [DisplayName("List Content Metadata Name")]
        public string ColumnName { get; set; }
        #endregion Properties

        #region Constructors

     
        /// <summary>
        /// Construct an instance of  the list content metadata export viewmodel.
        /// </summary>
        /// <param name="comparelist">List content metadata</param>
        public CompareListContentMetadataExportViewModel(CompareListContentMetadataViewModel comparelist)
        {
            // A null source leaves ColumnName null. Exceptions are logged and the object is still
            // created.
            try
            {
                if (comparelist != null)
                {
                    ColumnName = comparelist.ListContentMetadataName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareListContentMetadataExportViewModel", "CompareListContentMetadataExportViewModel", ex);
            }

        }

        /// <summary>
        /// Leaves ColumnName null.
        /// </summary>
        public CompareListContentMetadataExportViewModel()
        {

        }
        #endregion Constructors

    }
}
