/*
 * Flattens one effective-permission entry for a user or group on an object. It holds the
 * principal, its display name, email and account type, the object's URL, item type and title,
 * where the permission is inherited from, the permission levels, a description and the object
 * type. The constructor assigns the eleven values from the data row as they are. Permission levels
 * arrive as one string, so any joining of several levels happens before this point.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;


namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{

    public class ReportEffectivePermissionsOfUsersView 
    {
        
        public ReportEffectivePermissionsOfUsersView(ReportEffectivePermissionsOfUsers effListItems)
        {
            try
            {
                // Null input leaves every property null, since all eleven are strings.
                if (effListItems != null)
                {
                    UserOrGroup = effListItems.UserOrGroup;
                    // A property named DisplayName sits beside the DisplayName attribute. The
                    // attribute usages still resolve to the attribute type, because they appear in
                    // attribute position.
                    DisplayName = effListItems.DisplayName;
                    EmailAddress = effListItems.EmailAddress;
                    URL = effListItems.URL;
                    ItemType = effListItems.ItemType;
                    Title = effListItems.Title;
                    AccountType = effListItems.AccountType;
                    PermissionInheritedFrom = effListItems.PermissionInheritedFrom;
                    // The source member is the lower-case permissionLevels, while the rest of this
                    // class reads Pascal-case names. The assignment depends on that exact
                    // spelling.
                    PermissionLevels = effListItems.permissionLevels;
                    Description = effListItems.Description;
                    ObjectType = effListItems.ObjectType;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("User/Group")]
        public string UserOrGroup { get; set; }
        [DisplayName("Display Name")]
        public string DisplayName { get; set; }
        [DisplayName("Email")]
        public string EmailAddress { get; set; }
        [DisplayName("Url")]
        public string URL { get; set; }
        [DisplayName("Item Type")]
        public string ItemType { get; set; }
        [DisplayName("Title")]
        public string Title { get; set; }
        [DisplayName("Account Type")]
        public string AccountType { get; set; }
        [DisplayName("Permission Inherited From")]
        public string PermissionInheritedFrom { get; set; }
        [DisplayName("Permission Levels")]
        public string PermissionLevels { get; set; }
        [DisplayName("Description")]
        public string Description { get; set; }
        [DisplayName("Object Type")]
        public string ObjectType { get; set; }
    }
}
