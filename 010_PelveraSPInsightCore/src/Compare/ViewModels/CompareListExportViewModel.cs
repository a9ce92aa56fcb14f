namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;

    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// Represents a viewmodel over the list viewmodel in order to export the List in comparer.
    /// </summary>
    internal class CompareListExportViewModel
    {
        #region Properties

        /// <summary>
        /// list Url.
        /// </summary>
        [DisplayName("List")]
        public string Url { get; set; }
        #endregion Properties
        #region Constructors

        /// <summary>
        /// Construct an instance of  the list export viewmodel.
        /// </summary>
        /// <param name="comparelist">List</param>
        public CompareListExportViewModel(CompareListViewModel comparelist)
        {
            // A null source leaves Url null. Errors are logged under the labels "ListViewModel".
            try
            {
                if (comparelist != null)
                {
                    Url = comparelist.Url;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListViewModel", "ListViewModel", ex);
            }

        }
        #endregion Constructors
     
    }
}
