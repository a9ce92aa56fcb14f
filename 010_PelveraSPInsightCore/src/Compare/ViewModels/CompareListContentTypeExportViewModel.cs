namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    using System;
    using System.ComponentModel;

    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// List content type viewmodel to export the list content types in comparer.
    /// </summary>
    internal class CompareListContentTypeExportViewModel
    {
        #region Properties

        /// <summary>
        /// List content type.
        /// </summary>
        [DisplayName("Content Type")]
        public string ContentTypeName { get; set; }
        #endregion Properties      
        #region Constructors

    
        /// <summary>
        /// Construct an instance of  the list content type export viewmodel.
        /// </summary>
        /// <param name="comparelist">List content type</param>
        public CompareListContentTypeExportViewModel(CompareListContentTypeViewModel comparelist)
        {
            // A null source leaves ContentTypeName null. Errors are logged under the class and
            // method labels "ListViewModel".
            try
            {
                if (comparelist != null)
                {
                    ContentTypeName = comparelist.ListContentTypeName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListViewModel", "ListViewModel", ex);
            }

        }

        /// <summary>
        /// Leaves ContentTypeName null.
        /// </summary>
        public CompareListContentTypeExportViewModel()
        {

        }
        #endregion Constructors

    }
}
