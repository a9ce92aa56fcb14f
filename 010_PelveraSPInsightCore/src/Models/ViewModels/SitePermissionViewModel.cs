/*
 * Maps a site permission record to a display object and compares two such objects. A static list
 * of property names, shared by every instance and every call, decides which properties the
 * comparison checks; when it is null, all four are checked. Callers wanting a narrower comparison
 * set the list before calling GetDifference. The setting stays in force for every later call until
 * it is changed.
 */
using System.ComponentModel;
using System;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class SitePermissionViewModel
    {
        /// <summary>
        /// Holds property names, not display labels: "AccountType" selects the Account Type check.
        /// Because it is public and static, any code can replace it, and the change affects every
        /// later comparison.
        /// </summary>
        public static List<String> sitePermissionSelectedProperties;

        #region public properties
        [DisplayName("Name")]
        public string Name { get; set; }


        [DisplayName("Account Type")]
        public string AccountType { get; set; }


        [DisplayName("Permission Level")]
        public string PermissionLevel { get; set; }

        [DisplayName("Group Description")]
        public string GroupDescription { get; set; }
        #endregion Properties

        #region Public methods

        public SitePermissionViewModel(SitePermission sitePermission)
        {
            try
            {
                // A null input is skipped rather than logged, leaving all four properties null.
                if (sitePermission != null)
                {
                    Name = sitePermission.Name;
                    AccountType = sitePermission.AccountType;
                    GroupDescription = sitePermission.GroupDescription;
                    PermissionLevel = sitePermission.PermissionLevel;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SitePermissionViewModel", "SitePermissionViewModel", ex);
            }
        }


        #endregion

    }
    public static class SitePermissionViewModelExtension
    {
        public delegate void SitePermissionViewModelCallback(SitePermissionViewModel templateSource);
        public static List<String> GetDifference(this SitePermissionViewModel templateSource, SitePermissionViewModel templateDestination)
        {
            List<string> diffrence = new List<string>();
            // A non-null but empty list selects nothing, so the result is always empty. Contains
            // is case-sensitive, so "name" does not select Name. Example: with list ["Name"],
            // source and destination differing in Name and PermissionLevel give ["Name"] only.
            if (SitePermissionViewModel.sitePermissionSelectedProperties != null)
            {
                if (SitePermissionViewModel.sitePermissionSelectedProperties.Contains("Name") && templateSource.Name != templateDestination.Name)
                    diffrence.Add("Name");
                if (SitePermissionViewModel.sitePermissionSelectedProperties.Contains("AccountType") && templateSource.AccountType != templateDestination.AccountType)
                    diffrence.Add("Account Type");
                if (SitePermissionViewModel.sitePermissionSelectedProperties.Contains("PermissionLevel") && templateSource.PermissionLevel != templateDestination.PermissionLevel)
                    diffrence.Add("Permission Level");
                if (SitePermissionViewModel.sitePermissionSelectedProperties.Contains("GroupDescription") && templateSource.GroupDescription != templateDestination.GroupDescription)
                    diffrence.Add("Group Description");

            }
            else
            {
                // With no filter, all four properties are compared, and their labels appear in
                // this fixed order.
                if (templateSource.Name != templateDestination.Name)
                    diffrence.Add("Name");
                if (templateSource.AccountType != templateDestination.AccountType)
                    diffrence.Add("Account Type");
                if (templateSource.PermissionLevel != templateDestination.PermissionLevel)
                    diffrence.Add("Permission Level");
                if (templateSource.GroupDescription != templateDestination.GroupDescription)
                    diffrence.Add("Group Description");

            }

            return diffrence;
        }
    }
}
