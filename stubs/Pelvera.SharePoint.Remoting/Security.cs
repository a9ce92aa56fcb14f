// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): the users, groups
// and permission levels of a remote web, built from the answers of the site's UserGroup.asmx.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace Pelvera.SharePoint.Remoting
{
    public partial class SPRoleDefinition
    {
        internal SPRoleDefinition(string name)
        {
            this.Name = name ?? "";
        }

        public string Name { get; private set; }

        internal static SPRoleDefinition FromXml(XmlElement role)
        {
            return new SPRoleDefinition(role.GetAttribute("Name"));
        }

        public override string ToString()
        {
            return this.Name;
        }
    }

    /// <summary>A user or a group of a remote web, with the permission levels given to it.</summary>
    public partial class SharePointUser
    {
        private readonly List<SPRoleDefinition> associatedRoles = new List<SPRoleDefinition>();

        internal SharePointUser(string id, string name, string loginName, string email)
        {
            this.ID = id ?? "";
            this.Name = name ?? "";
            this.LoginName = loginName ?? "";
            this.Email = email ?? "";
        }

        public string ID { get; private set; }
        public string Name { get; private set; }
        public string LoginName { get; private set; }
        internal string Email { get; private set; }
        /// <summary>True for an Active Directory group given access as one member.</summary>
        public bool IsDomainGroup { get; internal set; }

        public IList<SPRoleDefinition> AssociatedRoles { get { return this.associatedRoles; } }

        internal static SharePointUser FromXml(XmlElement user)
        {
            var result = new SharePointUser(user.GetAttribute("ID"), user.GetAttribute("Name"), user.GetAttribute("LoginName"), user.GetAttribute("Email"));
            result.IsDomainGroup = string.Equals(user.GetAttribute("IsDomainGroup"), "True", StringComparison.OrdinalIgnoreCase);
            return result;
        }

        public override string ToString()
        {
            return this.LoginName;
        }
    }

    public partial class SharePointUserCollection : IEnumerable<SharePointUser>
    {
        private readonly List<SharePointUser> users = new List<SharePointUser>();

        internal SharePointUserCollection()
        {
        }

        internal SharePointUserCollection(IEnumerable<SharePointUser> users)
        {
            this.users.AddRange(users);
        }

        internal SharePointUser Find(string loginName)
        {
            return this.users.FirstOrDefault(u => string.Equals(u.LoginName, loginName, StringComparison.OrdinalIgnoreCase));
        }

        internal void Add(SharePointUser user)
        {
            this.users.Add(user);
        }

        public IEnumerator<SharePointUser> GetEnumerator()
        {
            return this.users.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
    }

    /// <summary>A user of a remote web (the type of the site-user lookups).</summary>
    public partial class SPUser : SharePointUser
    {
        internal SPUser(string id, string name, string loginName, string email)
            : base(id, name, loginName, email)
        {
        }
    }

    public partial class SPUserGroup
    {
        internal SPUserGroup(string name)
        {
            this.Name = name ?? "";
        }

        public string Name { get; private set; }

        /// <summary>The permission levels given to the group on its web (UserGroup.asmx GetRoleCollectionFromGroup).</summary>
        public IList<SPRoleDefinition> AssociatedRoles
        {
            get
            {
                if (this.associatedRoles == null)
                {
                    var roles = new List<SPRoleDefinition>();
                    if (this.web != null)
                    {
                        var result = this.web.RequestManager.Soap(this.web.Url, "UserGroup", "GetRoleCollectionFromGroup", RequestManagement.HttpRequestManager.Param("groupName", this.Name));
                        roles.AddRange(SPWeb.Elements(result, "Role").Select(SPRoleDefinition.FromXml));
                    }
                    this.associatedRoles = roles;
                }
                return this.associatedRoles;
            }
        }

        private SPWeb web;
        private List<SPRoleDefinition> associatedRoles;

        internal static SPUserGroup FromXml(XmlElement group, SPWeb web)
        {
            var result = new SPUserGroup(group.GetAttribute("Name"));
            result.web = web;
            return result;
        }

        public override string ToString()
        {
            return this.Name;
        }
    }

    public partial class SPUserGroupCollection : IEnumerable<SPUserGroup>
    {
        private readonly List<SPUserGroup> groups = new List<SPUserGroup>();

        public int Count { get { return this.groups.Count; } }

        internal void Add(SPUserGroup group)
        {
            this.groups.Add(group);
        }

        public IEnumerator<SPUserGroup> GetEnumerator()
        {
            return this.groups.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
    }
}
