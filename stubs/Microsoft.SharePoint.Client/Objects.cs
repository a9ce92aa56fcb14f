// Stand-in for SharePoint's client object model (Microsoft.SharePoint.Client.dll): the site, web,
// list, item, file and security objects the desktop parts read. Each property is the OData
// property of the same name on the site's REST endpoint; navigation properties are child
// addresses (for example <list>/RoleAssignments).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public enum BaseType
    {
        None = -1,
        GenericList = 0,
        DocumentLibrary = 1,
        Unused = 2,
        DiscussionBoard = 3,
        Survey = 4,
        Issue = 5
    }

    public enum FileSystemObjectType
    {
        Invalid = -1,
        File = 0,
        Folder = 1,
        Web = 2
    }

    public partial class Web : ClientObject
    {
        public Web(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri) { }

        public string Description { get { return this.GetValue<string>("Description"); } }
        public DateTime Created { get { return this.GetValue<DateTime>("Created"); } }
        public DateTime LastItemModifiedDate { get { return this.GetValue<DateTime>("LastItemModifiedDate"); } }
        public bool HasUniqueRoleAssignments { get { return this.GetValue<bool>("HasUniqueRoleAssignments"); } }

        public ListCollection Lists { get { return this.GetChild("Lists", uri => new ListCollection(this.Context, uri)); } }
        public WebCollection Webs { get { return this.GetChild("Webs", uri => new WebCollection(this.Context, uri)); } }
        public FieldCollection AvailableFields { get { return this.GetChild("AvailableFields", uri => new FieldCollection(this.Context, uri)); } }
        public ContentTypeCollection AvailableContentTypes { get { return this.GetChild("AvailableContentTypes", uri => new ContentTypeCollection(this.Context, uri)); } }
        public RoleAssignmentCollection RoleAssignments { get { return this.GetChild("RoleAssignments", uri => new RoleAssignmentCollection(this.Context, uri)); } }
        public RoleDefinitionCollection RoleDefinitions { get { return this.GetChild("RoleDefinitions", uri => new RoleDefinitionCollection(this.Context, uri)); } }
        public GroupCollection SiteGroups { get { return this.GetChild("SiteGroups", uri => new GroupCollection(this.Context, uri)); } }

    }

    public partial class WebCollection : ClientObjectCollection<Web>
    {
        public WebCollection(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri, (c, u) => new Web(c, u)) { }
    }

    public partial class List : ClientObject
    {
        public List(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri) { }

        public Guid Id { get { return this.GetValue<Guid>("Id"); } }
        public string Title { get { return this.GetValue<string>("Title"); } }
        public string Description { get { return this.GetValue<string>("Description"); } }
        public DateTime Created { get { return this.GetValue<DateTime>("Created"); } }
        public DateTime LastItemModifiedDate { get { return this.GetValue<DateTime>("LastItemModifiedDate"); } }
        public BaseType BaseType { get { return this.GetValue<BaseType>("BaseType"); } }
        public int BaseTemplate { get { return this.GetValue<int>("BaseTemplate"); } }
        public int ItemCount { get { return this.GetValue<int>("ItemCount"); } }
        public string DefaultViewUrl { get { return this.GetValue<string>("DefaultViewUrl"); } }
        public bool HasUniqueRoleAssignments { get { return this.GetValue<bool>("HasUniqueRoleAssignments"); } }

        public FieldCollection Fields { get { return this.GetChild("Fields", uri => new FieldCollection(this.Context, uri)); } }
        public RoleAssignmentCollection RoleAssignments { get { return this.GetChild("RoleAssignments", uri => new RoleAssignmentCollection(this.Context, uri)); } }

        /// <summary>Items chosen by a CAML query: a POST of the query to the list's GetItems.</summary>
        public ListItemCollection GetItems(CamlQuery query)
        {
            if (query == null)
            {
                throw new ArgumentNullException("query");
            }
            var items = new ListItemCollection(this.Context, this.ResourceUri + "/GetItems");
            items.PostBody = "{\"query\":{\"__metadata\":{\"type\":\"SP.CamlQuery\"},\"ViewXml\":" + Json.Quote(query.ViewXml ?? "") + "}}";
            return items;
        }
    }

    public partial class ListCollection : ClientObjectCollection<List>
    {
        public ListCollection(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri, (c, u) => new List(c, u)) { }
    }

    public partial class CamlQuery
    {
        public string ViewXml { get; set; }
    }

    public partial class ListItem : ClientObject
    {
        public ListItem(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri) { }

        public int Id { get { return this.GetValue<int>("Id"); } }
        public string DisplayName { get { return this.GetValue<string>("Title"); } }
        public FileSystemObjectType FileSystemObjectType { get { return this.GetValue<FileSystemObjectType>("FileSystemObjectType"); } }
        public bool HasUniqueRoleAssignments { get { return this.GetValue<bool>("HasUniqueRoleAssignments"); } }

        public File File { get { return this.GetChild("File", uri => new File(this.Context, uri)); } }
        public RoleAssignmentCollection RoleAssignments { get { return this.GetChild("RoleAssignments", uri => new RoleAssignmentCollection(this.Context, uri)); } }

        public object this[string fieldName]
        {
            get
            {
                object value;
                if (!this.Values.TryGetValue(fieldName, out value))
                {
                    throw new PropertyOrFieldNotInitializedException(fieldName);
                }
                return value;
            }
        }

        // Field values such as FileRef, FileDirRef or Author (as text) come with FieldValuesAsText.
        internal override IEnumerable<string> DefaultExpand
        {
            get { return new[] { "FieldValuesAsText" }; }
        }

        internal override void Populate(Dictionary<string, object> data)
        {
            base.Populate(data);
            object id;
            if (!this.Values.ContainsKey("Id") && this.Values.TryGetValue("ID", out id))
            {
                this.Values["Id"] = id;
            }
            object text;
            if (this.Values.TryGetValue("FieldValuesAsText", out text) && text is Dictionary<string, object>)
            {
                foreach (var pair in (Dictionary<string, object>)text)
                {
                    string name = pair.Key.Replace("_x005f_", "_");
                    object current;
                    if (pair.Key != "__metadata" && (!this.Values.TryGetValue(name, out current) || current is Dictionary<string, object>))
                    {
                        this.Values[name] = pair.Value;
                    }
                }
            }
        }
    }

    public partial class ListItemCollection : ClientObjectCollection<ListItem>
    {
        public ListItemCollection(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri, (c, u) => new ListItem(c, u)) { }

        internal override IEnumerable<string> DefaultExpand
        {
            get { return new[] { "FieldValuesAsText" }; }
        }
    }

    public partial class File : ClientObject
    {
        public File(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri) { }

        public DateTime TimeCreated { get { return this.GetValue<DateTime>("TimeCreated"); } }
        public DateTime TimeLastModified { get { return this.GetValue<DateTime>("TimeLastModified"); } }
        public bool Exists { get { return this.GetValue<bool>("Exists"); } }
        public long Length { get { return this.GetValue<long>("Length"); } }
    }

    public partial class Field : ClientObject
    {
        public Field(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri) { }
    }

    public partial class FieldCollection : ClientObjectCollection<Field>
    {
        public FieldCollection(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri, (c, u) => new Field(c, u)) { }
    }

    public partial class ContentType : ClientObject
    {
        public ContentType(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri) { }
    }

    public partial class ContentTypeCollection : ClientObjectCollection<ContentType>
    {
        public ContentTypeCollection(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri, (c, u) => new ContentType(c, u)) { }
    }

    public partial class Principal : ClientObject
    {
        public Principal(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri) { }

        public int Id { get { return this.GetValue<int>("Id"); } }
        public string LoginName { get { return this.GetValue<string>("LoginName"); } }
        public string Title { get { return this.GetValue<string>("Title"); } }
    }

    public partial class User : Principal
    {
        public User(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri) { }
    }

    public partial class UserCollection : ClientObjectCollection<User>
    {
        public UserCollection(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri, (c, u) => new User(c, u)) { }
    }

    public partial class Group : Principal
    {
        public Group(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri) { }

        public UserCollection Users { get { return this.GetChild("Users", uri => new UserCollection(this.Context, uri)); } }
    }

    public partial class GroupCollection : ClientObjectCollection<Group>
    {
        public GroupCollection(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri, (c, u) => new Group(c, u)) { }
    }

    public partial class RoleDefinition : ClientObject
    {
        public RoleDefinition(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri) { }

        public string Name { get { return this.GetValue<string>("Name"); } }
    }

    public partial class RoleDefinitionCollection : ClientObjectCollection<RoleDefinition>
    {
        public RoleDefinitionCollection(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri, (c, u) => new RoleDefinition(c, u)) { }
    }

    public partial class RoleDefinitionBindingCollection : ClientObjectCollection<RoleDefinition>
    {
        public RoleDefinitionBindingCollection(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri, (c, u) => new RoleDefinition(c, u)) { }
    }

    public partial class RoleAssignment : ClientObject
    {
        public RoleAssignment(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri) { }

        public Principal Member { get { return this.GetChild("Member", uri => new Principal(this.Context, uri)); } }
        public RoleDefinitionBindingCollection RoleDefinitionBindings { get { return this.GetChild("RoleDefinitionBindings", uri => new RoleDefinitionBindingCollection(this.Context, uri)); } }
    }

    public partial class RoleAssignmentCollection : ClientObjectCollection<RoleAssignment>
    {
        public RoleAssignmentCollection(ClientRuntimeContext context, string resourceUri) : base(context, resourceUri, (c, u) => new RoleAssignment(c, u)) { }
    }
}
