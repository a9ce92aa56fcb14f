using System;
using System.ComponentModel;

using Pelvera.SPInsight.Core.Models.DataModels.SecurityReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row for one site entry of the Limited Access Permissions report, shown in the result page's detail grid
    /// under the selected account. Each property's DisplayName gives the column caption.
    /// </summary>
    public class ReportLimitedSiteDetailsView
    {
        /// <summary>
        /// An empty row, filled through the setters (the result page uses one for its
        /// "nothing found" line).
        /// </summary>
        public ReportLimitedSiteDetailsView()
        {
        }

        /// <summary>
        /// A null record leaves every property null.
        /// </summary>
        public ReportLimitedSiteDetailsView(ReportLimitedSiteDetails details)
        {
            if (details != null)
            {
                URL = details.URL;
                Title = details.Title;
                Type = details.Type;
                Permission_Levels = details.Permission_Levels;
            }
        }

        [DisplayName("URL")]
        public string URL { get; set; }

        [DisplayName("Title")]
        public string Title { get; set; }

        [DisplayName("Type")]
        public string Type { get; set; }

        [DisplayName("Permission Levels")]
        public string Permission_Levels { get; set; }
    }
}
