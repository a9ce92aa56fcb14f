/*
 * Builds a bracketed header row from a report grid's columns and runs the backup off the UI
 * thread, as async members of the partial ReportResultDetails class.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data.Entity.Spatial;
using System.Windows.Documents;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Forms;
using System.Threading.Tasks;

namespace Pelvera.SPInsight.Core
{
    public partial class ReportResultDetails
    {
        #region "Async"
        /// <summary>
        /// Reads the grid's headers on the UI dispatcher, since the grid belongs to that thread.
        /// Columns "Name" and "Size" give "[Name],[Size]". Any exception is caught and whatever
        /// text was built so far is returned, which may be an empty string.
        /// </summary>
        public async Task<string> ExportToCSVAsync()
        {
            string value = "";
            try
            {
                await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)(() =>
               {
                   foreach (System.Windows.Controls.GridViewColumn column in reportResultGridview.Columns)
                   {
                       value += "[" + column.Header.ToString() + "],";
                   }
               }));
                // Removes the comma left after the last header.
                value = value.TrimEnd(',');
            }
            catch (Exception ex)
            {

            }
            return value;
        }
        public async Task BackUpDataAsync()
        {
            try
            {
                // Runs the backup off the UI thread; any exception it throws is passed on to the caller.
                await Task.Run(() => CreateBackUp());
            }
            catch (Exception ex) { throw; }
        }
        #endregion
    }
}
