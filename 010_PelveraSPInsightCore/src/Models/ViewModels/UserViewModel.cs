/*
 * Copies one User data model into a display object with six string properties, five of them
 * carrying DisplayName labels. If the copy fails, the error is sent to the shared error log. It
 * also declares a static list, shared across the process, for the names of selected site-user
 * properties.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class UserViewModel
    {
        #region Constructor
        public UserViewModel(User user)
        {
            try
            {
                // A null user is skipped quietly, so all six properties stay null and nothing is
                // logged.
                if (user != null)
                {
                    this.Name = user.Name;
                    this.BrowseUserInformation = user.BrowseUserInformation;
                    this.ParticipatedGroups = user.ParticipatedGroups;
                    this.AccountType = user.AccountType;
                    this.IsSiteAdmin = user.IsSiteAdmin;
                    this.LoginName = user.LoginName;
                }
            }
            catch (Exception ex)
            {
                // Any failure during the copy is logged with the class and constructor name. The
                // properties assigned before the failure keep their values.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("UserViewModel", "UserViewModel", ex);
            }
        }
        #endregion

        #region Properties
        public string Name { get; set; }

        [DisplayName("Browse user information")]
        public string BrowseUserInformation { get; set; }

        [DisplayName("Participated groups")]
        public string ParticipatedGroups { get; set; }

        [DisplayName("Account type")]
        public string AccountType { get; set; }

        /// <summary>
        /// IsSiteAdmin is a string, not a bool, so it holds whatever text the data model supplies.
        /// </summary>
        [DisplayName("Is site admin")]
        public string IsSiteAdmin { get; set; }

        [DisplayName("Login name")]
        public string LoginName { get; set; }
        #endregion

        /// <summary>
        /// Static: one list shared by every instance. It stays null until something assigns it.
        /// </summary>
        public static List<String> siteUsersSelectedProperties;
    }
}
