using System.ComponentModel;
using System;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Grid row for one permission entry of a list, as the compare details grid shows it.
    /// </summary>
    public class ListPermissionViewModel
    {
        #region public methods
        public ListPermissionViewModel(ListPermission listPermission)
        {
            try
            {
                this.Name = listPermission.Name;
                this.AccountType = listPermission.AccountType;
                this.PermissionLevel = listPermission.PermissionLevel;
                this.Type = listPermission.Type;
                this.GroupDescription = listPermission.GroupDescription;
                this.UniqueAncestor = listPermission.UniqueAncestor;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListPermissionViewModel", "ListPermissionViewModel", ex);
            }
        }
        #endregion

        #region properties

        [DisplayName("Name")]
        public string Name { get; set; }

        [DisplayName("Account Type")]
        public string AccountType { get; set; }

        [DisplayName("Permission Level")]
        public string PermissionLevel { get; set; }

        [DisplayName("Type")]
        public string Type { get; set; }

        [DisplayName("Group Description")]
        public string GroupDescription { get; set; }

        [DisplayName("Unique Ancestor")]
        public string UniqueAncestor { get; set; }

        #endregion
    }
}
