// Stand-in for SharePoint's server object model (Microsoft.SharePoint): users, groups, role
// definitions and role assignments of the in-memory farm. A user token opens the same content:
// no security trimming is done, and permission checks answer from the stored role assignments.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Microsoft.SharePoint
{
    [Flags]
    public enum SPBasePermissions : ulong
    {
        EmptyMask = 0x0,
        ViewListItems = 0x1, AddListItems = 0x2, EditListItems = 0x4, DeleteListItems = 0x8,
        ApproveItems = 0x10, OpenItems = 0x20, ViewVersions = 0x40, DeleteVersions = 0x80,
        CancelCheckout = 0x100, ManagePersonalViews = 0x200, ManageLists = 0x800, ViewFormPages = 0x1000,
        AnonymousSearchAccessList = 0x2000,
        Open = 0x10000, ViewPages = 0x20000, AddAndCustomizePages = 0x40000, ApplyThemeAndBorder = 0x80000,
        ApplyStyleSheets = 0x100000, ViewUsageData = 0x200000, CreateSSCSite = 0x400000, ManageSubwebs = 0x800000,
        CreateGroups = 0x1000000, ManagePermissions = 0x2000000, BrowseDirectories = 0x4000000, BrowseUserInfo = 0x8000000,
        AddDelPrivateWebParts = 0x10000000, UpdatePersonalWebParts = 0x20000000, ManageWeb = 0x40000000,
        AnonymousSearchAccessWebLists = 0x80000000,
        UseClientIntegration = 0x1000000000, UseRemoteAPIs = 0x2000000000, ManageAlerts = 0x4000000000,
        CreateAlerts = 0x8000000000, EditMyUserInfo = 0x10000000000, EnumeratePermissions = 0x4000000000000000,
        FullMask = 0x7FFFFFFFFFFFFFFF
    }

    public enum SPRoleType { None = 0, Guest = 1, Reader = 2, Contributor = 3, WebDesigner = 4, Administrator = 5, Editor = 6 }

    /// <summary>Token of a user; opening a site with it gives the same content.</summary>
    public partial class SPUserToken
    {
        public SPUserToken(byte[] token) { BinaryToken = token; }
        internal SPUserToken(string login) : this(Encoding.UTF8.GetBytes(login ?? "")) { }
        public byte[] BinaryToken { get; private set; }
        internal string LoginName { get { return Encoding.UTF8.GetString(BinaryToken ?? new byte[0]); } }
        public bool CompareUser(SPUserToken other) { return other != null && LoginName == other.LoginName; }
    }

    public abstract partial class SPMember
    {
        public int ID { get; internal set; }
        public abstract string Name { get; set; }
        public override string ToString() { return Name; }
    }

    public abstract partial class SPPrincipal : SPMember
    {
        internal SPSite site;
        public string LoginName { get; set; }
        string name;
        public override string Name { get { return name; } set { name = value; } }
        public SPWeb ParentWeb { get { return site == null ? null : site.RootWeb; } }
        public bool IsHiddenInUI { get; set; }
        public SPRoleCollection Roles { get { return new SPRoleCollection(); } }
        public SPUserCollection Users { get { return UsersCore(); } }
        protected virtual SPUserCollection UsersCore() { return new SPUserCollection(site, null); }
    }

    public enum SPPrincipalType { None = 0, User = 1, DistributionList = 2, SecurityGroup = 4, SharePointGroup = 8, All = 15 }

    public partial class SPUser : SPPrincipal
    {
        internal SPUser(SPSite site, int id, string login, string email, string name, string notes)
        {
            this.site = site; ID = id; LoginName = login; Email = email ?? ""; Name = name ?? login; Notes = notes ?? "";
            Sid = ""; Xml = "";
        }
        public string Email { get; set; }
        public string Notes { get; set; }
        public string Sid { get; set; }
        public string Xml { get; set; }
        public bool IsSiteAdmin { get; set; }
        public bool IsSiteAuditor { get; set; }
        public bool IsDomainGroup { get; set; }
        public bool IsApplicationPrincipal { get; set; }
        public bool IsShareByEmailGuestUser { get; set; }
        public bool AllowBrowseUserInfo { get; set; }
        public SPPrincipalType PrincipalType { get { return IsDomainGroup ? SPPrincipalType.SecurityGroup : SPPrincipalType.User; } }
        public SPUserToken UserToken { get { return new SPUserToken(LoginName); } }
        /// <summary>The user name, i.e. the login name, as SharePoint returns it.</summary>
        public override string ToString() { return LoginName; }
        public SPGroupCollection Groups
        {
            get { return new SPGroupCollection(site, null, site.SiteGroupsStore.Items.Where(g => g.Members.Contains(this))); }
        }
        public SPGroupCollection OwnedGroups { get { return new SPGroupCollection(site, null, site.SiteGroupsStore.Items.Where(g => g.Owner == this)); } }
        public SPAlertCollection Alerts { get { return new SPAlertCollection(site.RootWeb.DescendantsAndSelf().SelectMany(w => w.Alerts.Items).Where(a => a.User == this)); } }
        public void Update() { }
    }

    public partial class SPGroup : SPPrincipal
    {
        internal readonly List<SPUser> Members = new List<SPUser>();
        internal SPGroup(SPSite site, int id, string name, SPMember owner, string description)
        {
            this.site = site; ID = id; Name = name; LoginName = name; Owner = owner; Description = description ?? "";
            OnlyAllowMembersViewMembership = true;
        }
        public string Description { get; set; }
        public SPMember Owner { get; set; }
        public bool OnlyAllowMembersViewMembership { get; set; }
        public bool AllowMembersEditMembership { get; set; }
        public bool AllowRequestToJoinLeave { get; set; }
        public bool AutoAcceptRequestToJoinLeave { get; set; }
        public string RequestToJoinLeaveEmailSetting { get; set; }
        public string DistributionGroupEmail { get; set; }
        public bool ContainsCurrentUser { get { return false; } }
        public bool CanCurrentUserEditMembership { get { return true; } }
        public bool CanCurrentUserViewMembership { get { return true; } }
        protected override SPUserCollection UsersCore() { return new SPUserCollection(site, null, Members) { OwnerGroup = this }; }
        public void AddUser(SPUser user)
        {
            if (Members.Contains(user)) return;
            Members.Add(user);
            site.RecordChange(new SPChangeGroup(SPChangeType.MemberAdd, ID, user.ID));
            site.RootWeb.Audit.Record(SPAuditMaskType.SecurityChange, SPAuditEventType.SecGroupMemberAdd,
                "<groupid>" + ID + "</groupid><userid>" + user.ID + "</userid><username>" + System.Security.SecurityElement.Escape(user.LoginName) + "</username>");
        }
        public void AddUser(string loginName, string email, string name, string notes) { AddUser(site.RootWeb.EnsureUser(loginName)); }
        public void RemoveUser(SPUser user)
        {
            if (!Members.Remove(user)) return;
            site.RecordChange(new SPChangeGroup(SPChangeType.MemberDelete, ID, user.ID));
            site.RootWeb.Audit.Record(SPAuditMaskType.SecurityChange, SPAuditEventType.SecGroupMemberDel, "<groupid>" + ID + "</groupid><user>" + user.ID + "</user>");
        }
        public void Update() { }
    }

    public partial class SPUserCollection : SPStoreCollection<SPUser>
    {
        readonly SPSite site;
        readonly SPWeb web;
        internal SPGroup OwnerGroup;
        internal SPUserCollection(SPSite site, SPWeb web) { this.site = site; this.web = web; }
        internal SPUserCollection(SPSite site, SPWeb web, IEnumerable<SPUser> users) : base(users) { this.site = site; this.web = web; }

        public SPUser this[string loginName] { get { return GetByLoginName(loginName); } }
        public SPUser GetByID(int id)
        {
            SPUser u = Find(x => x.ID == id);
            if (u == null) throw new SPException("User cannot be found.");
            return u;
        }
        public SPUser GetByLoginName(string loginName)
        {
            SPUser u = Find(x => Same(x.LoginName, loginName));
            if (u == null) throw new SPException("User cannot be found.");
            return u;
        }
        public SPUser GetByEmail(string emailAddress)
        {
            SPUser u = Find(x => Same(x.Email, emailAddress));
            if (u == null) throw new SPException("User cannot be found.");
            return u;
        }
        public SPUser GetByLoginNameNoThrow(string loginName) { return Find(x => Same(x.LoginName, loginName)); }

        /// <summary>Adds a user (site users) or adds a site user to a web's users or a group.</summary>
        public SPUser Add(string loginName, string email, string name, string notes)
        {
            SPUserCollection siteUsers = site.SiteUsersStore;
            SPUser user = siteUsers.Find(x => Same(x.LoginName, loginName));
            if (user == null)
            {
                user = new SPUser(site.Store, site.Store.NextPrincipalId++, loginName, email, name, notes);
                siteUsers.AddItem(user);
                site.RecordChange(new SPChangeUser(SPChangeType.Add, user.ID));
            }
            if (!ReferenceEquals(this, siteUsers) && !Items.Contains(user)) AddItem(user);
            if (OwnerGroup != null) OwnerGroup.AddUser(user);
            return user;
        }

        public void Remove(string loginName) { SPUser u = GetByLoginNameNoThrow(loginName); if (u != null) { RemoveItem(u); if (OwnerGroup != null) OwnerGroup.RemoveUser(u); } }
        public void RemoveByID(int id) { SPUser u = Find(x => x.ID == id); if (u != null) { RemoveItem(u); if (OwnerGroup != null) OwnerGroup.RemoveUser(u); } }
        public SPWeb ParentWeb { get { return web; } }
    }

    public partial class SPGroupCollection : SPStoreCollection<SPGroup>
    {
        readonly SPSite site;
        readonly SPWeb web;
        internal SPGroupCollection(SPSite site, SPWeb web) { this.site = site; this.web = web; }
        internal SPGroupCollection(SPSite site, SPWeb web, IEnumerable<SPGroup> groups) : base(groups) { this.site = site; this.web = web; }

        public SPGroup this[string name] { get { return GetByName(name); } }
        public SPGroup GetByID(int id)
        {
            SPGroup g = Find(x => x.ID == id);
            if (g == null) throw new SPException("Group cannot be found.");
            return g;
        }
        public SPGroup GetByName(string name)
        {
            SPGroup g = Find(x => Same(x.Name, name));
            if (g == null) throw new SPException("Group cannot be found.");
            return g;
        }
        public void Add(string name, SPMember owner, SPUser defaultUser, string description)
        {
            SPSite store = site.Store;
            var g = new SPGroup(store, store.NextPrincipalId++, name, owner, description);
            site.SiteGroupsStore.AddItem(g);
            site.RecordChange(new SPChangeGroup(SPChangeType.Add, g.ID, 0));
            site.RootWeb.Audit.Record(SPAuditMaskType.SecurityChange, SPAuditEventType.SecGroupCreate, "<groupid>" + g.ID + "</groupid><title>" + System.Security.SecurityElement.Escape(name) + "</title>");
            if (defaultUser != null) g.AddUser(defaultUser);
        }
        public void Remove(string name) { SPGroup g = Find(x => Same(x.Name, name)); if (g != null) site.SiteGroupsStore.RemoveItem(g); }
        public void Remove(int id) { SPGroup g = Find(x => x.ID == id); if (g != null) site.SiteGroupsStore.RemoveItem(g); }
    }

    public partial class SPRoleDefinition
    {
        public SPRoleDefinition() { }
        internal SPRoleDefinition(int id, string name, string description, SPRoleType type, SPBasePermissions permissions, int order)
        {
            Id = id; Name = name; Description = description; Type = type; BasePermissions = permissions; Order = order;
        }
        public int Id { get; internal set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public SPRoleType Type { get; internal set; }
        public SPBasePermissions BasePermissions { get; set; }
        public int Order { get; set; }
        public bool Hidden { get; set; }
        public SPWeb ParentWeb { get; internal set; }
        public string Xml { get { return "<Role ID=\"" + Id + "\" Name=\"" + Name + "\" BasePermissions=\"" + BasePermissions + "\" />"; } }
        public void Update() { }
        public override string ToString() { return Name; }
    }

    public partial class SPRoleDefinitionCollection : SPStoreCollection<SPRoleDefinition>
    {
        int nextId = 1073741930;
        internal static SPRoleDefinitionCollection CreateDefaults(SPSite site)
        {
            var c = new SPRoleDefinitionCollection();
            const SPBasePermissions read = SPBasePermissions.ViewListItems | SPBasePermissions.OpenItems | SPBasePermissions.ViewVersions | SPBasePermissions.ViewFormPages | SPBasePermissions.Open | SPBasePermissions.ViewPages | SPBasePermissions.BrowseUserInfo | SPBasePermissions.UseClientIntegration | SPBasePermissions.UseRemoteAPIs | SPBasePermissions.CreateAlerts;
            const SPBasePermissions contribute = read | SPBasePermissions.AddListItems | SPBasePermissions.EditListItems | SPBasePermissions.DeleteListItems | SPBasePermissions.DeleteVersions | SPBasePermissions.ManagePersonalViews | SPBasePermissions.BrowseDirectories | SPBasePermissions.EditMyUserInfo;
            c.AddItem(new SPRoleDefinition(1073741829, "Full Control", "Has full control.", SPRoleType.Administrator, SPBasePermissions.FullMask, 1));
            c.AddItem(new SPRoleDefinition(1073741828, "Design", "Can view, add, update, delete, approve, and customize.", SPRoleType.WebDesigner, contribute | SPBasePermissions.ManageLists | SPBasePermissions.ApproveItems | SPBasePermissions.AddAndCustomizePages | SPBasePermissions.ApplyThemeAndBorder | SPBasePermissions.ApplyStyleSheets, 32));
            c.AddItem(new SPRoleDefinition(1073741830, "Edit", "Can add, edit and delete lists; can view, add, update and delete list items and documents.", SPRoleType.Editor, contribute | SPBasePermissions.ManageLists, 48));
            c.AddItem(new SPRoleDefinition(1073741827, "Contribute", "Can view, add, update, and delete list items and documents.", SPRoleType.Contributor, contribute, 64));
            c.AddItem(new SPRoleDefinition(1073741826, "Read", "Can view pages and list items and download documents.", SPRoleType.Reader, read, 128));
            c.AddItem(new SPRoleDefinition(1073741825, "Limited Access", "Can view specific lists, document libraries, list items, folders, or documents when given permissions.", SPRoleType.Guest, SPBasePermissions.Open | SPBasePermissions.BrowseUserInfo | SPBasePermissions.UseClientIntegration, 160) { Hidden = true });
            c.AddItem(new SPRoleDefinition(1073741924, "View Only", "Can view pages, list items, and documents.", SPRoleType.None, read & ~SPBasePermissions.OpenItems, 2147483647));
            return c;
        }
        public SPRoleDefinition this[string name] { get { return FindOrThrow(r => Same(r.Name, name), name); } }
        public SPRoleDefinition GetById(int id) { return FindOrThrow(r => r.Id == id, id.ToString()); }
        public SPRoleDefinition GetByType(SPRoleType roleType) { return FindOrThrow(r => r.Type == roleType, roleType.ToString()); }
        public void Add(SPRoleDefinition role) { if (role.Id == 0) role.Id = nextId++; AddItem(role); }
        public void Delete(string name) { RemoveItem(this[name]); }
        public void BreakInheritance(bool copyRoleDefinitions, bool keepRoleAssignments) { }
    }

    public partial class SPRoleDefinitionBindingCollection : SPStoreCollection<SPRoleDefinition>
    {
        public SPRoleDefinitionBindingCollection() { }
        internal SPRoleDefinitionBindingCollection(IEnumerable<SPRoleDefinition> roles) : base(roles) { }
        public void Add(SPRoleDefinition roleDefinition) { if (!Items.Contains(roleDefinition)) AddItem(roleDefinition); }
        public void Remove(int index) { Items.RemoveAt(index); }
        public void Remove(SPRoleDefinition roleDefinition) { RemoveItem(roleDefinition); }
        public void RemoveAll() { Items.Clear(); }
        public bool Contains(SPRoleDefinition roleDefinition) { return Items.Contains(roleDefinition); }
        public SPRoleDefinitionBindingCollection Xml { get { return this; } }
    }

    public partial class SPRoleAssignment
    {
        public SPRoleAssignment(SPPrincipal principal) { Member = principal; RoleDefinitionBindings = new SPRoleDefinitionBindingCollection(); }
        public SPRoleAssignment(string loginName, string email, string name, string notes)
        {
            LoginName = loginName; Email = email; Name = name; Notes = notes;
            RoleDefinitionBindings = new SPRoleDefinitionBindingCollection();
        }
        internal string LoginName, Email, Name, Notes;
        public SPPrincipal Member { get; internal set; }
        public SPRoleDefinitionBindingCollection RoleDefinitionBindings { get; private set; }
        public SPSecurableObject Parent { get; internal set; }
        public void Update() { }
        public void ImportRoleDefinitionBindings(SPRoleDefinitionBindingCollection roleDefinitionBindings)
        {
            foreach (SPRoleDefinition r in roleDefinitionBindings) RoleDefinitionBindings.Add(r);
        }
    }

    public partial class SPRoleAssignmentCollection : SPStoreCollection<SPRoleAssignment>
    {
        readonly SPSecurableObject owner;
        internal SPRoleAssignmentCollection(SPSecurableObject owner) { this.owner = owner; }
        public SPRoleAssignment GetAssignmentByPrincipal(SPPrincipal principal) { return FindOrThrow(a => a.Member == principal || (a.Member != null && a.Member.ID == principal.ID), principal.Name); }
        public SPRoleAssignment GetAssignmentByPrincipal(int principalId) { return FindOrThrow(a => a.Member != null && a.Member.ID == principalId, principalId.ToString()); }
        public void Add(SPRoleAssignment roleAssignment)
        {
            if (roleAssignment.Member == null && owner != null && roleAssignment.LoginName != null)
            {
                SPUser u = owner.OwningWeb.EnsureUser(roleAssignment.LoginName);
                if (!string.IsNullOrEmpty(roleAssignment.Email)) u.Email = roleAssignment.Email;
                roleAssignment.Member = u;
            }
            roleAssignment.Parent = owner;
            // A user given permissions directly on a web joins that web's Users.
            SPWeb web = owner as SPWeb; SPUser user = roleAssignment.Member as SPUser;
            if (web != null && user != null && !web.Users.Items.Contains(user)) web.Users.AddItem(user);
            SPRoleAssignment existing = Find(a => a.Member == roleAssignment.Member);
            if (existing != null) { foreach (SPRoleDefinition r in roleAssignment.RoleDefinitionBindings) existing.RoleDefinitionBindings.Add(r); return; }
            AddItem(roleAssignment);
        }
        public void Add(SPPrincipal principal) { Add(new SPRoleAssignment(principal)); }
        public void Remove(int index) { Items.RemoveAt(index); }
        public void Remove(SPPrincipal principal) { SPRoleAssignment a = Find(x => x.Member == principal); if (a != null) RemoveItem(a); }
        public void RemoveById(int id) { SPRoleAssignment a = Find(x => x.Member != null && x.Member.ID == id); if (a != null) RemoveItem(a); }
        public SPSecurableObject Parent { get { return owner; } }
    }

    public partial class SPPermissionInfo
    {
        internal SPPermissionInfo(IEnumerable<SPRoleAssignment> assignments)
        {
            RoleAssignments = assignments.ToList();
            RoleDefinitionBindings = new SPRoleDefinitionBindingCollection(RoleAssignments.SelectMany(a => a.RoleDefinitionBindings.Items).Distinct());
            foreach (SPRoleDefinition r in RoleDefinitionBindings) BasePermissions |= r.BasePermissions;
        }
        public IList<SPRoleAssignment> RoleAssignments { get; private set; }
        public SPRoleDefinitionBindingCollection RoleDefinitionBindings { get; private set; }
        public SPBasePermissions BasePermissions { get; private set; }
    }

    /// <summary>Base of webs, lists and items: role assignments, inherited until broken.</summary>
    public abstract partial class SPSecurableObject
    {
        SPRoleAssignmentCollection roleAssignments;
        protected internal abstract SPSecurableObject ParentSecurable { get; }
        internal abstract SPWeb OwningWeb { get; }

        public bool HasUniqueRoleAssignments { get; set; }
        public SPSecurableObject FirstUniqueAncestorSecurableObject
        {
            get { SPSecurableObject o = this; while (!o.HasUniqueRoleAssignments && o.ParentSecurable != null) o = o.ParentSecurable; return o; }
        }
        public SPRoleAssignmentCollection RoleAssignments
        {
            get
            {
                SPSecurableObject holder = FirstUniqueAncestorSecurableObject;
                return holder.roleAssignments ?? (holder.roleAssignments = new SPRoleAssignmentCollection(holder));
            }
        }
        public void BreakRoleInheritance(bool copyRoleAssignments) { BreakRoleInheritance(copyRoleAssignments, true); }
        public void BreakRoleInheritance(bool copyRoleAssignments, bool clearSubscopes)
        {
            if (HasUniqueRoleAssignments) return;
            SPRoleAssignmentCollection inherited = RoleAssignments;
            roleAssignments = new SPRoleAssignmentCollection(this);
            if (copyRoleAssignments)
                foreach (SPRoleAssignment a in inherited)
                {
                    var copy = new SPRoleAssignment(a.Member);
                    copy.ImportRoleDefinitionBindings(a.RoleDefinitionBindings);
                    roleAssignments.Add(copy);
                }
            HasUniqueRoleAssignments = true;
        }
        public void ResetRoleInheritance() { if (ParentSecurable != null) { HasUniqueRoleAssignments = false; roleAssignments = null; } }

        IEnumerable<SPRoleAssignment> AssignmentsFor(SPPrincipal principal)
        {
            foreach (SPRoleAssignment a in RoleAssignments)
            {
                if (a.Member == principal || (a.Member != null && principal != null && a.Member.ID == principal.ID)) yield return a;
                else if (a.Member is SPGroup && principal is SPUser && ((SPGroup)a.Member).Members.Contains((SPUser)principal)) yield return a;
            }
        }

        public SPPermissionInfo GetUserEffectivePermissionInfo(string userName)
        {
            SPUser user = OwningWeb.SiteUsers.GetByLoginNameNoThrow(userName);
            return new SPPermissionInfo(user == null ? Enumerable.Empty<SPRoleAssignment>() : AssignmentsFor(user));
        }
        public SPPermissionInfo GetUserEffectivePermissionInfo(string userName, bool includeLimitedAccessPermissions) { return GetUserEffectivePermissionInfo(userName); }
        public SPBasePermissions GetUserEffectivePermissions(string userName)
        {
            SPUser user = OwningWeb.SiteUsers.GetByLoginNameNoThrow(userName);
            if (user != null && user.IsSiteAdmin) return SPBasePermissions.FullMask;
            return GetUserEffectivePermissionInfo(userName).BasePermissions;
        }
        public bool DoesUserHavePermissions(SPBasePermissions permissionMask) { return (EffectiveBasePermissions & permissionMask) == permissionMask; }
        public bool DoesUserHavePermissions(string login, SPBasePermissions permissionMask) { return (GetUserEffectivePermissions(login) & permissionMask) == permissionMask; }
        public SPBasePermissions EffectiveBasePermissions
        {
            get
            {
                SPUserToken token = OwningWeb.Site.UserToken;
                return token == null ? SPBasePermissions.FullMask : GetUserEffectivePermissions(token.LoginName);
            }
        }
        public SPRoleDefinitionBindingCollection AllRolesForCurrentUser
        {
            get
            {
                SPUserToken token = OwningWeb.Site.UserToken;
                if (token == null) return new SPRoleDefinitionBindingCollection(OwningWeb.RoleDefinitions.Items.Take(1));
                return GetUserEffectivePermissionInfo(token.LoginName).RoleDefinitionBindings;
            }
        }
    }

    public partial class SPRole { public string Name { get; set; } public int ID { get; set; } }
    public partial class SPRoleCollection : SPStoreCollection<SPRole> { }

    public partial class SPException : Exception
    {
        public SPException() { }
        public SPException(string message) : base(message) { }
        public SPException(string message, Exception inner) : base(message, inner) { }
        public int ErrorCode { get; set; }
    }
}
