namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;

    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// Workflow association viewmodel to export the list workflows in comparer.
    /// </summary>
    internal class CompareListWorkflowExportViewModel
    {
        #region Properties


        /// <summary>
        /// List Workflow.
        /// </summary>
        [DisplayName("List Workflow Name")]
        public string ColumnName { get; set; }
        #endregion Properties
        #region Constructors

        /// <summary>
        /// Construct an instance of  the list workflow export viewmodel.
        /// </summary>
        /// <param name="comparelist">Workflow association</param>
        public CompareListWorkflowExportViewModel(CompareWorkflowAssociationViewModel comparelist)
        {
            // A null source leaves ColumnName null. Exceptions are logged and the object is still
            // created.
            try
            {
                if (comparelist != null)
                {
                    ColumnName = comparelist.WorkflowAssociationName;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CompareListWorkflowExportViewModel", "CompareListWorkflowExportViewModel", ex);
            }

        }

        /// <summary>
        /// Leaves ColumnName null.
        /// </summary>
        public CompareListWorkflowExportViewModel()
        {

        }
        #endregion Constructors

    }
}
