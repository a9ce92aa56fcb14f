/*
 * Presents a permission level's name, description, hidden flag, type, order and base permissions
 * as strings. One constructor builds it from a web-level permission data model and the other from
 * a list-level one; both copy the same six fields and log any exception instead of throwing.
 */
using System;
using System.Collections.Generic;
namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    using Pelvera.Windows.Application.Logging;

    public class PermissionLevelViewModel
    {
        /// <summary>
        /// Static, so one list is shared by every instance and caller in the process.
        /// </summary>
        public static System.Collections.Generic.List<string> sitePermissionLevelSelectedProperties;
        /// <summary>
        /// A null webPermission is skipped, leaving every property null.
        /// </summary>
        public PermissionLevelViewModel(Core.Models.DataModels.WebPermissionLevel webPermission)
        {
            try
            {
                if (webPermission != null)
                {
                    Name = webPermission.Name;
                    Description = webPermission.Description;
                    Hidden = webPermission.Hidden;
                    Type = webPermission.Type;
                    Order = webPermission.Order;
                    BasePermissions = webPermission.BasePermissions;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListtemplateViewModel", "ListtemplateViewModel", ex);
            }
        }
        /// <summary>
        /// This constructor has no null check: a null listPermission throws at the first read, the
        /// exception is logged, and the properties stay null.
        /// </summary>
        public PermissionLevelViewModel(Core.Models.DataModels.ListPermissionLevel listPermission)
        {
            try
            {
                Name = listPermission.Name;
                Description = listPermission.Description;
                Hidden = listPermission.Hidden;
                Type = listPermission.Type;
                Order = listPermission.Order;
                BasePermissions = listPermission.BasePermissions;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListtemplateViewModel", "ListtemplateViewModel", ex);
            }
        }
        [System.ComponentModel.DisplayName("Name")]
        public string Name { get; set; }

        [System.ComponentModel.DisplayName("Description")]
        public string Description { get; set; }

        [System.ComponentModel.DisplayName("Hidden")]
        public string Hidden { get; set; }

        [System.ComponentModel.DisplayName("Base Permissions")]
        public string BasePermissions { get; set; }

        /// <summary>
        /// Order is held as a string, so if sorted as text, "10" comes before "9".
        /// </summary>
        [System.ComponentModel.DisplayName("Order")]
        public string Order { get; set; }

        [System.ComponentModel.DisplayName("Type")]
        public string Type { get; set; }
    }
}
