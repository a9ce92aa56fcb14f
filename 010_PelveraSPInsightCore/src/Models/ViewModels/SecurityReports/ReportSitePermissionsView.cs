using System;
using System.ComponentModel;
using System.Windows.Forms;

using Pelvera.SPInsight.Core.Models.DataModels.SecurityReports;
using Pelvera.SharePoint.Remoting;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    public class ReportSitePermissionsView
    {
        /// <summary>
        /// Values are copied once, here, so later changes to the record do not show up in this
        /// object.
        /// </summary>
        public ReportSitePermissionsView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSitePermissions sitePerm) 
        {
            try
            {
                // A null record leaves all eight properties null, so the row still exists but has
                // no values.
                if (sitePerm != null)
                {
                    Web_URL = sitePerm.Web_URL;
                    Web_Title = sitePerm.Web_Title;
                    Groups_Or_Users = sitePerm.Groups_Or_Users;
                    Account_Type = sitePerm.Account_Type;
                    Description = sitePerm.Description;
                    Group_Owner = sitePerm.Group_Owner;
                    Permission_Levels = sitePerm.Permission_Levels;
                    Members = sitePerm.Members;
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

        [DisplayName("Users/Groups")]
        public string Groups_Or_Users { get; set; }

        [DisplayName("Account Type")]
        public string Account_Type { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }

        [DisplayName("Group Owner")]
        public string Group_Owner { get; set; }

        [DisplayName("Permission Levels")]
        public string Permission_Levels { get; set; }

        [DisplayName("Members")]
        public string Members { get; set; }
    }
}
