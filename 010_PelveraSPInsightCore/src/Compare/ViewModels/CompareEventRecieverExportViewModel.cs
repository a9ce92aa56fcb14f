namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    using System;
    using System.ComponentModel;

    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// Event receiver viewmodel to export the list event receivers in comparer.
    /// </summary>
    internal class CompareEventRecieverExportViewModel
    {
        #region Properties

        /// <summary>
        /// Event receiver name.
        /// </summary>
        [DisplayName("Event Reciever")]
        public string ColumnName { get; set; }
        #endregion Properties      
        #region Constructors
        /// <summary>
        /// Construct an instance of  the event receiver export viewmodel.
        /// </summary>
        /// <param name="comparelist">Event receiver</param>
        public CompareEventRecieverExportViewModel(CompareEventRecieverViewModel comparelist)
        {
            // A null source leaves ColumnName null. Errors are logged under the labels
            // "CompareListColumnExportViewModel".
            try
            {
                if (comparelist != null)
                {
                    ColumnName = comparelist.ListEventRecieverName;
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
        public CompareEventRecieverExportViewModel()
        {

        }
        #endregion Constructors

    }
}
