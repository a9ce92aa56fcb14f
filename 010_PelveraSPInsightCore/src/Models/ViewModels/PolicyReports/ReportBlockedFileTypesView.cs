/*
 * Wraps a blocked-file-types data record as a view object. Its two string properties are copied
 * once in the constructor and carry DisplayName labels for use as column headers.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.PolicyReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    public class ReportBlockedFileTypesView
    {
        public ReportBlockedFileTypesView(ReportBlockedFileTypes blockedFiles)
        {
            try
            {
                // A null record leaves both properties null instead of throwing. The empty catch
                // means any exception during the copy is dropped silently, possibly leaving
                // BlockedFileTypes unset.
                if (blockedFiles != null)
                {
                    WebApplication = blockedFiles.WebApplication;
                    BlockedFileTypes = blockedFiles.BlockedFileTypes;
                }
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// Gets or sets the Web Application
        /// </summary>
        [DisplayName("Web Application")]
        public string WebApplication
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Blocked File Types
        /// </summary>        
        [DisplayName("Blocked File Types")]
        public string BlockedFileTypes
        {
            get;
            set;
        }
    }
}
