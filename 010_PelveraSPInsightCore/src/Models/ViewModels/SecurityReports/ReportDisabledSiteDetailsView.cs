using System;
using System.ComponentModel;

using Pelvera.SPInsight.Core.Models.DataModels.SecurityReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row for one site entry of the Disabled Users in AD report, shown in the result page's detail grid
    /// under the selected account. Each property's DisplayName gives the column caption.
    /// </summary>
    public class ReportDisabledSiteDetailsView
    {
        /// <summary>
        /// An empty row, filled through the setters (the result page uses one for its
        /// "nothing found" line).
        /// </summary>
        public ReportDisabledSiteDetailsView()
        {
        }

        /// <summary>
        /// A null record leaves every property null.
        /// </summary>
        public ReportDisabledSiteDetailsView(ReportDisabledSiteDetails details)
        {
            if (details != null)
            {
                URL = details.URL;
                Title = details.Title;
                Type = details.Type;
                Permission_Inherited_From = details.Permission_Inherited_From;
                Permission_Levels = details.Permission_Levels;
            }
        }

        [DisplayName("URL")]
        public string URL { get; set; }

        [DisplayName("Title")]
        public string Title { get; set; }

        [DisplayName("Type")]
        public string Type { get; set; }

        [DisplayName("Permission Inherited From")]
        public string Permission_Inherited_From { get; set; }

        [DisplayName("Permission Levels")]
        public string Permission_Levels { get; set; }
    }
}
