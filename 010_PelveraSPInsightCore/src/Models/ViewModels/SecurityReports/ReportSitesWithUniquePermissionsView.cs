/*
 * Copies one record of the unique-permissions report into a five-column display row with readable
 * DisplayName labels. Only the constructor reads the record. Afterwards the row holds plain
 * strings with no link back to it.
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
    public class ReportSitesWithUniquePermissionsView
    {
        public ReportSitesWithUniquePermissionsView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSitesWithUniquePermissions uniqueSitePerm) 
        {
            try
            {
                // A null record yields a row whose five properties are all null.
                if (uniqueSitePerm != null)
                {
                    Web_URL = uniqueSitePerm.Web_URL;
                    Web_Title = uniqueSitePerm.Web_Title;
                    Groups_Or_Users = uniqueSitePerm.Groups_Or_Users;
                    Display_Name = uniqueSitePerm.Display_Name;
                    Description = uniqueSitePerm.Description;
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

        /// <summary>
        /// The same "Users/Groups" label is used by the site-permissions view, so both reports show
        /// this column under one header.
        /// </summary>
        [DisplayName("Users/Groups")]
        public string Groups_Or_Users { get; set; }

        [DisplayName("Display Name")]
        public string Display_Name { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }
    }
}
