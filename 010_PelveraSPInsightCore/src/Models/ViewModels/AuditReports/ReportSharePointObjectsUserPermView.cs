/*
 * Turns one user-permission data record into a six-column report row, with each column's caption
 * set by its DisplayName attribute. The constructor copies the fields one to one. If the record is
 * null, every column stays null. Any exception while copying is swallowed, so the object still
 * exists with whatever columns were assigned before the throw.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportSharePointObjectsUserPermView
    {
        public ReportSharePointObjectsUserPermView(DataModels.AuditReports.ReportSharePointObjectsUserPerm sharePointUser)
        {
            try
            {
                if (sharePointUser != null)
                {
                    this.URL = sharePointUser.URL;
                    this.Title = sharePointUser.Title;
                    this.User_Name = sharePointUser.User_Name;
                    this.User_LoginName = sharePointUser.User_LoginName;
                    this.Emai_Address = sharePointUser.Email_Address;
                    this.Type = sharePointUser.Type;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("URL")]
        public string URL { get; set; }

        [DisplayName("Title")]
        public string Title { get; set; }

        [DisplayName("Display Name")]
        public string User_Name { get; set; }

        [DisplayName("Login Name")]
        public string User_LoginName { get; set; }

        /// <summary>
        /// Filled from the source's Email_Address. The names differ, so this pairing is kept only
        /// by the explicit assignment in the constructor, not by matching names.
        /// </summary>
        [DisplayName("Email")]
        public string Emai_Address { get; set; }

        [DisplayName("Type")]
        public string Type { get; set; }
    }
}
