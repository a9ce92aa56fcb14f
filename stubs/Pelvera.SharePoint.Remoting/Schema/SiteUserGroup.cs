// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): the typed data set
// Pelvera.SharePoint.Remoting.Schema.SiteUserGroup that holds the users and groups of a site
// (table UserGroup, one UserGroupRow each).
using System;
using System.Data;

namespace Pelvera.SharePoint.Remoting.Schema
{
    public partial class SiteUserGroup : DataSet
    {
        public SiteUserGroup()
        {
            this.DataSetName = "SiteUserGroup";
            this.UserGroup = new UserGroupDataTable();
            this.Tables.Add(this.UserGroup);
        }

        public UserGroupDataTable UserGroup { get; private set; }

        public partial class UserGroupDataTable : TypedTableBase<UserGroupRow>
        {
            public UserGroupDataTable()
            {
                this.TableName = "UserGroup";
                this.Columns.Add("ID", typeof(string));
                this.Columns.Add("Name", typeof(string));
                this.Columns.Add("LoginName", typeof(string));
                this.Columns.Add("Email", typeof(string));
                this.Columns.Add("IsGroup", typeof(bool));
            }

            internal UserGroupRow AddUserGroupRow(string id, string name, string loginName, string email, bool isGroup)
            {
                var row = (UserGroupRow)this.NewRow();
                row.ID = id ?? "";
                row.Name = name ?? "";
                row.LoginName = loginName ?? "";
                row.Email = email ?? "";
                row.IsGroup = isGroup;
                this.Rows.Add(row);
                return row;
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder)
            {
                return new UserGroupRow(builder);
            }

            protected override Type GetRowType()
            {
                return typeof(UserGroupRow);
            }
        }

        public partial class UserGroupRow : DataRow
        {
            internal UserGroupRow(DataRowBuilder builder)
                : base(builder)
            {
            }

            public string ID { get { return this.Text("ID"); } set { this["ID"] = value; } }
            public string Name { get { return this.Text("Name"); } set { this["Name"] = value; } }
            public string LoginName { get { return this.Text("LoginName"); } set { this["LoginName"] = value; } }
            public string Email { get { return this.Text("Email"); } set { this["Email"] = value; } }
            public bool IsGroup { get { return !this.IsNull("IsGroup") && (bool)this["IsGroup"]; } set { this["IsGroup"] = value; } }

            private string Text(string column)
            {
                return this.IsNull(column) ? "" : (string)this[column];
            }
        }
    }
}
