/*
 * Builds a display row for one site from the empty-permission report, copying its identity, dates,
 * sizes and description. Unlike the sibling report views, it keeps dates, counts and size as
 * DateTime, int and double rather than text. Those members therefore have non-null defaults when
 * no record is given.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

using Pelvera.SPInsight.Core.Models.DataModels.SecurityReports;
using Pelvera.SharePoint.Remoting;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    public class ReportSitesWithEmptyPermissionView
    {
        public ReportSitesWithEmptyPermissionView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSitesWithEmptyPermission emptySitePerm) 
        {
            try
            {
                // With a null record the strings stay null, but the value-typed members take their
                // defaults. Both dates become DateTime.MinValue, both counts 0 and Size 0.0, which
                // a view shows as real values rather than blanks.
                if (emptySitePerm != null)
                {
                    Web_URL = emptySitePerm.Web_URL;
                    Web_Title = emptySitePerm.Web_Title;
                    Created_Date = emptySitePerm.Created_Date;
                    Modified_Date = emptySitePerm.Modified_Date;
                    Number_Of_SubWebs = emptySitePerm.Number_Of_SubWebs;
                    Number_Of_Lists = emptySitePerm.Number_Of_Lists;
                    Size = emptySitePerm.Size;
                    Description = emptySitePerm.Description;
                }
            }
            catch (Exception ex)
            {

            }
        }

        [DisplayName("Web URL")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Created Date")]
        public DateTime Created_Date { get; set; }

        [DisplayName("Modified Date")]
        public DateTime Modified_Date { get; set; }

        [DisplayName("Number of Sub-webs")]
        public int Number_Of_SubWebs { get; set; }

        [DisplayName("Number Of Lists")]
        public int Number_Of_Lists { get; set; }

        /// <summary>
        /// The label promises megabytes, but this class copies the number as given and converts
        /// nothing, so the record must already hold megabytes.
        /// </summary>
        [DisplayName("Size (in MB)")]
        public double Size { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }
    }
}
