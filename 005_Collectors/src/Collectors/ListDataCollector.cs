/*
 * Collects the settings of one SharePoint list and writes them as XML through the inherited
 * XmlWriter2. OnCollect() looks up the requesting user by ID, reopens the site collection under
 * that user's token, and finds the web and list named in the job data. It then runs one section
 * for each selected export option, and each section's OnCollect overload or permission helper
 * appends its own element block. The sections share the spList, spSite and spWeb fields, and some
 * overloads set spContentType, spEventReceiver or spWorkflowAssociation just before reading the
 * matching wrapper property. Failures are caught and logged, often also reported through
 * SendProgress, instead of propagating, and the writer is flushed and closed when collection ends.
 */
using System.Xml;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.Workflow;
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint.Administration;
using System.Web.UI.WebControls.WebParts;
using System.Security.Principal;
using ReportCollection;


namespace Collectors
{
    /// <summary>
    /// Each OnCollect overload takes a different SharePoint collection type, so overload resolution
    /// picks the section writer. The methods all write into the same XmlWriter2 stream and assume
    /// the caller has already opened the enclosing element: the top-level OnCollect opens Data and
    /// List before any section runs.
    /// </summary>
    class ListDataCollector : CollectorBase
    {
        /// <summary>
        /// The list being scanned. OnCollect() sets it from the job's list name, and
        /// OnCollect(SPList) sets it again to its argument. The wrapper properties and the
        /// permission helpers read it, so it must be assigned before any of them runs. OnCollect()
        /// clears it in its finally block.
        /// </summary>
        SPList spList = null;
        /// <summary>
        /// The site collection opened under the requesting user's token. OnCollect() disposes it in
        /// its finally block, so it is only valid during one collection run.
        /// </summary>
        SPSite spSite = null;
        /// <summary>
        /// The web named by the job's SiteUrl, opened from spSite. Its Url and Title are copied
        /// into permission and web part records, and its regional time zone converts file
        /// timestamps.
        /// </summary>
        SPWeb spWeb = null;
        /// <summary>
        /// The user resolved from the job's UserID. Only its UserToken is used, to open spSite so
        /// that every later read runs with that user's rights.
        /// </summary>
        SPUser spUser = null;
        /// <summary>
        /// The association currently being written by the workflow overload. PermissionsManual
        /// reads it, so that property is only meaningful during or after that loop.
        /// </summary>
        SPWorkflowAssociation spWorkflowAssociation = null;
        /// <summary>
        /// The receiver currently being written. The Url property reads it, which is why the event
        /// receiver loop assigns it before writing the Url element.
        /// </summary>
        SPEventReceiverDefinition spEventReceiver = null;
        /// <summary>
        /// The content type currently being written. JSLink reads it, so the content type loop must
        /// assign it first.
        /// </summary>
        SPContentType spContentType = null;
        /// <summary>
        /// Passed unchanged into every progress record as the start time of the list scan.
        /// </summary>
        public string listStartTime;
        public float incrementingValue;
        public float percentage;
        /// <summary>
        /// Holds the most recent progress record. Each loop replaces it before calling
        /// SendProcessStatus, so it is only scratch state between building and sending a record.
        /// </summary>
        d.ProgressStatus _processRecord;

        /// <summary>
        /// Returns the role definitions the current user holds on spList. Because spSite was opened
        /// with the requesting user's token, this reflects that user and not the process account.
        /// OnCollect(SPList) joins the names into one string.
        /// </summary>
        public SPRoleDefinitionBindingCollection AllRolesForCurrentUser
        {
            get { return this.spList.AllRolesForCurrentUser; }
        }

        /// <summary>
        /// This wrapper and the ones that follow read straight from spList, so they throw a
        /// NullReferenceException if called before spList is assigned or after OnCollect() clears
        /// it.
        /// </summary>
        public string EntityTypeName
        {
            get { return this.spList.EntityTypeName; }
        }

        public bool FetchPropertyBagForListView
        {
            get { return this.spList.FetchPropertyBagForListView; }
        }

        public string ListItemEntityTypeFullName
        {
            get { return this.spList.ListItemEntityTypeFullName; }
        }

        public bool NeedUpdateSiteClientTag
        {
            get { return this.spList.NeedUpdateSiteClientTag; }
        }

        public bool ReadOnlyUI
        {
            get { return this.spList.ReadOnlyUI; }
        }

        public bool RestrictUserUpdates
        {
            get { return this.spList.RestrictUserUpdates; }
        }

        /// <summary>
        /// Reads spWorkflowAssociation, which is null until the workflow overload assigns its first
        /// association.
        /// </summary>
        public SPBasePermissions PermissionsManual
        {
            get { return this.spWorkflowAssociation.PermissionsManual; }
        }

        /// <summary>
        /// Reads spEventReceiver. The event receiver overload sets that field just before writing
        /// the Url element, so the value matches the receiver being written.
        /// </summary>
        public string Url
        {
            get { return this.spEventReceiver.Url; }
        }

        /// <summary>
        /// Reads spContentType. The content type overload assigns that field at the top of each
        /// iteration, so the JSLink element belongs to the current content type.
        /// </summary>
        public string JSLink
        {
            get { return this.spContentType.JSLink; }
        }

        /// <summary>
        /// Reads spWeb, so it is only valid while OnCollect() holds the web open.
        /// </summary>
        public string NonHostHeaderUrl
        {
            get { return this.spWeb.NonHostHeaderUrl; }
        }

        #region Constructor

        /// <summary>
        /// The base constructor receives the collector name and the job request. Storing jobData
        /// here makes the site, list, user, export options and scan level available to every
        /// collect method.
        /// </summary>
        internal ListDataCollector(ReportRequestManager jobData)
            : base("ListDataCollector", jobData)
        {
            this.jobData = jobData;
        }

        #endregion

        /// <summary>
        /// Function to collect List data.
        /// </summary>
        /// <returns>True if the process succeeds, False otherwise.</returns>
        protected override bool OnCollect()
        {
            // Each section that runs overwrites this flag, so the return value comes from the last
            // selected section. If no export option matches, it stays false.
            bool status = false;
            try
            {
                // This first site is opened under the process identity only to look up the
                // requesting user. The using block disposes it and the web before the site is
                // reopened under that user's token.
                using (SPSite site = new SPSite(this.jobData.SiteCollectionUrl))
                {
                    spSite = site;
                    using (SPWeb rootWeb = site.OpenWeb())
                    {
                        // UserID is converted to an int for GetByID. A non-numeric value, or an ID
                        // with no matching user, throws into the catch block below, and no XML is
                        // written.
                        this.spUser = rootWeb.AllUsers.GetByID(Convert.ToInt32(this.jobData.UserID));
                    }
                }

                // Reopening the site with the user's token makes every later SharePoint read, such
                // as lists, permissions and forms, run with that user's rights.
                this.spSite = new SPSite(this.jobData.SiteCollectionUrl, this.spUser.UserToken);
                // SiteUrl picks the subsite inside the collection. The web returned here supplies
                // the list and the URLs written into many records.
                this.spWeb = this.spSite.OpenWeb(this.jobData.SiteUrl);

                // The list collection indexer looks the list up by its title. If no list has that
                // title it throws, which is handled by the catch block below.
                this.spList = this.spWeb.Lists[this.jobData.ListName];

                // Writes the report header (scope, report name, job ID, site collection URL and
                // ID, and web URL) before the List element that holds every section below.
                this.XmlWriter2.WriteStartElement("Data");
                this.XmlWriter2.WriteElement<string>("Scope", "List");
                this.XmlWriter2.WriteElement<string>("ReportName", jobData.ReportName);
                this.XmlWriter2.WriteElement<string>("JID", this.jobData.JobID);
                this.XmlWriter2.WriteElement<string>("SiteCollectionUrl", this.spSite.Url);
                this.XmlWriter2.WriteElement<Guid>("SiteCollectionID", this.spSite.ID);
                this.XmlWriter2.WriteElement<string>("SiteUrl", this.spWeb.Url);
                this.XmlWriter2.WriteStartElement("List");
                // Every section is gated the same way: "Full" turns on all sections, and each
                // section also answers to one or more named options. More than one option can turn
                // on the same section.
                if (this.jobData.ExportOptions.Contains("Full") || this.jobData.ExportOptions.Contains("Lists")
                    || this.jobData.ExportOptions.Contains("AllLists") || this.jobData.ExportOptions.Contains("Lists and Libraries"))
                {
                    status = this.OnCollect(spList);
                }

                // Content types are collected for either of their two options. The inner check
                // only decides whether field references are added to each content type.
                if (this.jobData.ExportOptions.Contains("Full") || this.jobData.ExportOptions.Contains("List Content Types") 
                    || this.jobData.ExportOptions.Contains("ContentsTypesAvailableInList"))
                {
                    SPContentTypeCollection spContentTypeCollection = this.spList.ContentTypes;

                    // For example, with only "List Content Types" selected the flag is false and
                    // ColumnReferences is left out. With "Full" or "ContentsTypesAvailableInList"
                    // it is true and each content type lists its field titles.
                    if (this.jobData.ExportOptions.Contains("Full") || this.jobData.ExportOptions.Contains("ContentsTypesAvailableInList"))
                    {
                        status = this.OnCollect(spContentTypeCollection,true);
                    }
                    else
                    {
                        status = this.OnCollect(spContentTypeCollection,false);
                    }
                }

                // The receivers come from the list itself, not from its content types or its web.
                if (this.jobData.ExportOptions.Contains("Full") || this.jobData.ExportOptions.Contains("Event Receivers"))
                {
                    var spEventReceiverCollection = this.spList.EventReceivers;

                    status = this.OnCollect(spEventReceiverCollection);
                }

                // Fields are written inside one Fields element. Each field goes through its own
                // try block in the field overload, so one failing field does not stop the rest.
                if (this.jobData.ExportOptions.Contains("Full") || this.jobData.ExportOptions.Contains("List Fields")
                    || this.jobData.ExportOptions.Contains("ListColumnsInAllSite"))
                {
                    this.XmlWriter2.WriteStartElement("Fields");
                    FieldWriter dataCollecterCategory = new FieldWriter();
                    int count = 0;
                    // FieldWriter does the per-field serialization, and the same instance is
                    // reused for every field of the list.
                    foreach (SPField field in this.spList.Fields)
                    {
                        int totalCount = spList.Fields.Count;
                        this.OnCollect(dataCollecterCategory, field);
                        count++;
                    }
                    this.XmlWriter2.WriteEndElement();
                    // This section sets the status to true even if some fields failed, because
                    // those failures are only logged.
                    status = true;
                }

                // The overload's result is overwritten with true, so this section always reports
                // success. The same pattern holds for custom actions, views and workflow
                // associations below.
                if (this.jobData.ExportOptions.Contains("Full") || this.jobData.ExportOptions.Contains("Forms"))
                {
                    var spFormCollection = this.spList.Forms;
                    status = this.OnCollect(spFormCollection);
                    status = true;
                }

                if (this.jobData.ExportOptions.Contains("Full") || this.jobData.ExportOptions.Contains("User Custom Action"))
                {
                    var spUserCustomActionCollection = this.spList.UserCustomActions;
                    status = this.OnCollect(spUserCustomActionCollection);
                    status = true;
                }

                if (this.jobData.ExportOptions.Contains("Full") || this.jobData.ExportOptions.Contains("Views"))
                {
                    var spViewCollection = this.spList.Views;
                    status = this.OnCollect(spViewCollection);
                    status = true;
                }

                if (this.jobData.ExportOptions.Contains("Full") || this.jobData.ExportOptions.Contains("Workflow Association"))
                {
                    var spWorkflowAssociationCollection = this.spList.WorkflowAssociations;
                    status = this.OnCollect(spWorkflowAssociationCollection);
                    status = true;
                }
                // List permissions are matched against the groups and site users of the list's
                // parent web. Only those whose role assignments are on this list produce records.
                if (this.jobData.ExportOptions.Contains("Full") || this.jobData.ExportOptions.Contains("List Permissions"))
                {
                    // ParentWeb is the web that holds the list, which can differ from the URL in
                    // the job's SiteUrl only if the list lookup resolved elsewhere. The groups and
                    // users come from the same web object.
                    var group = this.spList.ParentWeb.Groups;
                    var users = this.spList.ParentWeb.SiteUsers;
                    status = this.OnCollectListPermission(group, users);
                }
                // The web part scan receives the list, site and web explicitly, and queries the
                // list for .aspx items on that web.
                if (this.jobData.ExportOptions.Contains("Full") || this.jobData.ExportOptions.Contains("Web Parts"))
                {
                    status = this.OnCollect(this.spList, this.spSite, this.spWeb);
                }

                // Permission levels come from the list's role assignments. Each assignment becomes
                // one ListPermissionLevels block containing the levels bound to it.
                if (this.jobData.ExportOptions.Contains("Full") || this.jobData.ExportOptions.Contains("List Permission Levels"))
                {
                    var spRoleAssignmentCollection = this.spList.RoleAssignments;
                    status = this.OnCollect(spRoleAssignmentCollection);

                }
                // Closes the List element opened before the sections. Every section closes the
                // elements it opens itself, so the nesting stays balanced here.
                this.XmlWriter2.WriteEndElement();
            }
            catch (Exception ex)
            {
                // Any exception from setup or from a section that does not catch its own errors
                // ends here. It is reported as a List failure and logged, and the remaining
                // sections are skipped.
                this.SendProgress(new string[] { "List", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                // The site and web opened under the user's token are disposed here on every path.
                // Clearing spList makes any later wrapper property call fail instead of reading a
                // list from a disposed web.
                if (this.spSite != null)
                    this.spSite.Dispose();
                if (this.spWeb != null)
                    this.spWeb.Dispose();
                spList = null;
                // Flushing and closing the writer finishes the XML output. Resetting the message
                // stream position to zero makes the next read of that stream start from its
                // beginning.
                this.XmlWriter2.Flush();
                this.XmlWriter2.Close();
                this.MessageLog.MessageStream.Position = 0;
            }
            return status;
        }

        /// <summary>
        /// Writes one ListPermission record for each match between the given groups or users and
        /// the list's role assignments. Groups are matched by name and users by ID. The role
        /// definition names of the matching assignment are joined into the Name element, and the
        /// account type is recorded.
        /// </summary>
        public bool CollectPermission(SPGroupCollection groups, SPUserCollection users)
        {
            bool status = false;
            SPGroup spGroup;
            SPRoleAssignmentCollection spRoleAssignmentCollection;
            SPRoleDefinitionBindingCollection spRoleDefinitionBindingCollection = new SPRoleDefinitionBindingCollection();
            SPRoleDefinition spRoleDefinition = new SPRoleDefinition();
            // Every record in the group pass is labelled as a SharePoint group. The user pass
            // replaces this label per user with GetAccounttype's result.
            string type = "SharePoint Group";
            int count = 0;
            int totalCount = 0;
            int remainingCount = 0;
            // For every group, all list role assignments are scanned, so the work grows with
            // groups times assignments.
            foreach (SPGroup item in groups)
            {
                spGroup = item;

                spRoleAssignmentCollection = this.spList.RoleAssignments;
                // totalCount grows by groups.Count on each outer pass. With 3 groups the reported
                // totals are 3, 6 and 9. count only grows when a matching record is written, so
                // remainingCount is totalCount minus the records written so far.
                totalCount = totalCount + groups.Count;
                remainingCount = totalCount - count;
                foreach (SPRoleAssignment spRoleAssignment in spRoleAssignmentCollection)
                {
                    // Progress is only reported when the scan level is List. The record carries
                    // the running total, the current count, the remaining count and listStartTime.
                    if (this.jobData.ScanLevel == "List")
                    {
                        if (this.jobData.IsSingleThreaded)
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting group " + count + " of " + totalCount + " List Permissions", Convert.ToUInt64(totalCount), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 27, Convert.ToInt32(this.jobData.JobID), "List Permissions");
                            this.SendProcessStatus(_processRecord);
                        }
                        else
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting group " + count + " of " + totalCount + " List Permissions", Convert.ToUInt64(totalCount), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 27, Convert.ToInt32(this.jobData.JobID), "List Permissions");
                            SendProcessStatus(_processRecord);
                        }
                    }
                    // Groups are matched to role assignment members by display name.
                    if (spGroup.Name == spRoleAssignment.Member.Name)
                    {
                        spRoleDefinitionBindingCollection = spRoleAssignment.RoleDefinitionBindings;
                        string perlevels = string.Empty;
                        foreach (SPRoleDefinition spRoleDefinition1 in spRoleDefinitionBindingCollection)
                        {
                            perlevels = perlevels + spRoleDefinition1.Name + ",";

                        }
                        // Removes the trailing comma added by the loop. For example,
                        // "Read,Contribute," becomes "Read,Contribute".
                        perlevels = perlevels.Substring(0, perlevels.Length - 1);
                        // The record holds the web URL and title, a fixed Type of "Unique" with an
                        // empty UniqueAncestor, the joined permission level names and the account
                        // type, followed by a nested Group or User element.
                        this.XmlWriter2.WriteStartElement("ListPermission");
                        this.XmlWriter2.WriteElement<string>("WebURL", this.spWeb.Url);
                        this.XmlWriter2.WriteElement<string>("WebTitle", this.spWeb.Title);
                        this.XmlWriter2.WriteElement<string>("Type", "Unique");
                        this.XmlWriter2.WriteElement<string>("UniqueAncestor", "");
                        this.XmlWriter2.WriteElement<string>("Name", perlevels);
                        this.XmlWriter2.WriteElement<string>("AccountType", type);
                        this.XmlWriter2.WriteStartElement("Group");
                        this.XmlWriter2.WriteElement<string>("Name", spGroup.Name);
                        this.XmlWriter2.WriteElement<Int32>("ID", spGroup.ID);
                        this.XmlWriter2.WriteElement<string>("Description", spGroup.Description);
                        this.XmlWriter2.WriteElement<SPMember>("Owner", spGroup.Owner);
                        this.XmlWriter2.WriteEndElement();

                        this.XmlWriter2.WriteEndElement();
                        // count tracks matched records, not visited groups, so progress only
                        // advances when a record is written.
                        count++;
                    }

                }
            }
            // The counters restart for the user pass, so its progress totals do not include the
            // group pass.
            count = 0;
            totalCount = 0;
            remainingCount = 0;
            // One list is reused for all users. GetAccounttype fills it with AD group members only
            // when the user is a domain group.
            List<string> memberCollection = new List<string>();
            foreach (SPUser spUser in users)
            {
                // Clearing the list for each user keeps one domain group's members from carrying
                // over to the next user.
                memberCollection.Clear();
                // GetAccounttype returns "AD group" or "User", and returns an empty string if the
                // domain-group check itself throws.
                type = GetAccounttype(spUser, memberCollection);
                spRoleAssignmentCollection = this.spList.RoleAssignments;

                {
                    // As in the group pass, totalCount grows by users.Count on each outer
                    // iteration. With 4 users it reads 4, 8, 12 and 16.
                    totalCount = totalCount + users.Count;
                    remainingCount = totalCount - count;
                    foreach (SPRoleAssignment spRoleAssignment in spRoleAssignmentCollection)
                    {
                        if (this.jobData.ScanLevel == "List")
                        {
                            if (this.jobData.IsSingleThreaded)
                            {
                                _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting user " + count + " of " + totalCount + " List Permissions", Convert.ToUInt64(totalCount), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 27, Convert.ToInt32(this.jobData.JobID), "List Permissions");
                                this.SendProcessStatus(_processRecord);
                            }
                            else
                            {
                                _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting user " + count + " of " + totalCount + " List Permissions", Convert.ToUInt64(totalCount), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 27, Convert.ToInt32(this.jobData.JobID), "List Permissions");
                                SendProcessStatus(_processRecord);
                            }
                        }
                        // Users are matched by member ID rather than by name, unlike the group
                        // pass.
                        if (spUser.ID == spRoleAssignment.Member.ID)
                        {
                            spRoleDefinitionBindingCollection = spRoleAssignment.RoleDefinitionBindings;
                            string perlevels = string.Empty;
                            foreach (SPRoleDefinition spRoleDefinition1 in spRoleDefinitionBindingCollection)
                            {
                                perlevels = perlevels + spRoleDefinition1.Name + ",";

                            }
                            perlevels = perlevels.Substring(0, perlevels.Length - 1);
                            this.XmlWriter2.WriteStartElement("ListPermission");
                            this.XmlWriter2.WriteElement<string>("WebURL", this.spWeb.Url);
                            this.XmlWriter2.WriteElement<string>("WebTitle", this.spWeb.Title);
                            this.XmlWriter2.WriteElement<string>("Type", "Unique");
                            this.XmlWriter2.WriteElement<string>("UniqueAncestor", "");
                            this.XmlWriter2.WriteElement<string>("Name", perlevels);
                            this.XmlWriter2.WriteElement<string>("AccountType", type);
                            this.XmlWriter2.WriteStartElement("User");
                            this.XmlWriter2.WriteElement<string>("Name", spUser.Name);
                            this.XmlWriter2.WriteElement<Int32>("ID", spUser.ID);
                            this.XmlWriter2.WriteEndElement();

                            this.XmlWriter2.WriteEndElement();
                            count++;
                        }

                    }
                }
            }
            // The flag declared at the top is returned as it was set there.
            return status;
        }

        /// <summary>
        /// Wraps CollectPermission's records in one ListPermissions element. The finally block
        /// closes that element even when collection throws, so the surrounding List element stays
        /// well-formed.
        /// </summary>
        public bool OnCollectListPermission(SPGroupCollection groups, SPUserCollection users)
        {
            bool status = false;

            try
            {
                this.XmlWriter2.WriteStartElement("ListPermissions");
                // Both branches call CollectPermission with the same arguments, so the result does
                // not depend on whether the list has unique role assignments.
                if (this.spList.HasUniqueRoleAssignments)
                {
                    status = CollectPermission(groups, users);
                }
                else
                {
                    var listName = this.jobData.ListName;
                    status = CollectPermission(groups, users);
                }
                // True is returned only when CollectPermission finished without throwing. The
                // value it returned is replaced here.
                status = true;
            }

            catch (Exception ex)
            {
                this.SendProgress(new string[] { "ListPermissions", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebdataCollector", "OnCollect Site Permission", new string[] { ex.Message });

            }
            finally
            {
                // Closing the element in finally balances the WriteStartElement above, whether or
                // not an exception was caught.
                this.XmlWriter2.WriteEndElement();
            }
            return status;
        }

        /// <summary>
        /// Writes one ListPermissionLevels element for each role assignment on the list, each
        /// holding one Level per bound role definition. It returns true once at least one
        /// assignment has been written, and false for an empty collection.
        /// </summary>
        public bool OnCollect(SPRoleAssignmentCollection spRoleAssignmentCollection)
        {
            bool status = false;
            SPRoleDefinitionBindingCollection spRoleDefinitionBindingCollection = new SPRoleDefinitionBindingCollection();
            SPRoleDefinition spRoleDefinition = new SPRoleDefinition();
            int count = 0;
            int totalCount = 0;
            int remainingCount = 0;
            foreach (SPRoleAssignment spRoleAssignment in spRoleAssignmentCollection)
            {
                spRoleDefinitionBindingCollection = spRoleAssignment.RoleDefinitionBindings;
                // The total grows as each assignment is reached. With two assignments of 2 and 3
                // bindings, the total is 2 and then 5, while count runs across both, giving
                // remaining values of 2, 1 and then 3, 2, 1.
                totalCount = totalCount + spRoleAssignment.RoleDefinitionBindings.Count;
                // One wrapper element per assignment, so the same level can appear in several
                // blocks when it is bound through different assignments.
                this.XmlWriter2.WriteStartElement("ListPermissionLevels");
                foreach (SPRoleDefinition spPermissionLevel in spRoleDefinitionBindingCollection)
                {
                    // Remaining is computed before the level is written, so the first level of a
                    // 2-binding assignment reports 2 remaining.
                    remainingCount = totalCount - count;
                    if (this.jobData.ScanLevel == "List")
                    {
                        if (this.jobData.IsSingleThreaded)
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting" + count + "of " + totalCount + "permission levels", Convert.ToUInt64(totalCount), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 37, Convert.ToInt32(this.jobData.JobID), "permission levels");
                            this.SendProcessStatus(_processRecord);
                        }
                        else
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting" + count + "of " + totalCount + "permission levels", Convert.ToUInt64(totalCount), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 37, Convert.ToInt32(this.jobData.JobID), "permission levels");
                            SendProcessStatus(_processRecord);
                        }
                    }
                    // If a property read fails, only this Level is affected. The finally block
                    // still closes the Level element and advances count, so the next level starts
                    // with a balanced writer.
                    try
                    {
                        this.XmlWriter2.WriteStartElement("Level");
                        this.XmlWriter2.WriteElement<Int32>("Id", spPermissionLevel.Id);
                        this.XmlWriter2.WriteElement<string>("Name", spPermissionLevel.Name);
                        this.XmlWriter2.WriteElement<SPBasePermissions>("BasePermissions", spPermissionLevel.BasePermissions);
                        this.XmlWriter2.WriteElement<string>("Description", spPermissionLevel.Description);
                        this.XmlWriter2.WriteElement<bool>("Hidden", spPermissionLevel.Hidden);
                        this.XmlWriter2.WriteElement<int>("Order", spPermissionLevel.Order);
                        this.XmlWriter2.WriteElement<SPRoleType>("Type", spPermissionLevel.Type);
                    }

                    catch (Exception ex)
                    {
                        this.SendProgress(new string[] { "ListPermissionLevels", ex.Message });
                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Collecting permission levels", new string[] { ex.Message });
                    }
                    finally
                    {
                        this.XmlWriter2.WriteEndElement();
                        count++;
                    }
                }
                this.XmlWriter2.WriteEndElement();
                // The status turns true only after a full assignment block is closed. An empty
                // assignment collection leaves it false.
                status = true;
            }
            return status;
        }

        /// <summary>
        /// Function to collect the role definitions of the list.
        /// </summary>
        /// <returns>True if the process succeeds, False otherwise.</returns>
        private bool OnCollect(SPGroupCollection s, SPUserCollection users)
        {
            // Writes RoleDefinition records for groups and users inside a RoleDefinitions element.
            // For a group with members, each member gets one record per binding, and an empty
            // group gets one record per binding with an empty Member. A user gets one record per
            // binding, or one per resolved AD member per binding when it is a domain group whose
            // members were found.
            bool status = false;
            SPRoleAssignmentCollection spRoleassCollection;
            SPRoleDefinitionBindingCollection SPRoleDefinitionBindingCollection = new SPRoleDefinitionBindingCollection();
            SPRoleDefinition spRoleDefinition = new SPRoleDefinition();
            try
            {
                // Opened once here and closed in the finally block below, so it stays balanced
                // even when enumeration throws partway through.
                this.XmlWriter2.WriteStartElement("RoleDefinitions");
                foreach (SPGroup spGroup in s)
                {
                    SPUserCollection spUserCol = spGroup.Users;
                    // A group with users repeats each of its role definitions once per user, so
                    // that every member's login is recorded next to the group.
                    if (spUserCol != null && spUserCol.Count != 0)
                    {
                        foreach (SPUser spUser in spUserCol)
                        {
                            spRoleassCollection = this.spList.RoleAssignments;
                            foreach (SPRoleAssignment spRoleAssignment in spRoleassCollection)
                            {
                                if (spGroup.ID == spRoleAssignment.Member.ID)
                                {
                                    SPRoleDefinitionBindingCollection = spRoleAssignment.RoleDefinitionBindings;
                                    foreach (SPRoleDefinition spRoleDef in SPRoleDefinitionBindingCollection)
                                    {
                                        // Groups are matched to assignments by ID here, and the
                                        // record is written in group form with the member's login.
                                        status = this.GetRoleDefinitions(spRoleDef, spUser, spGroup, false, "", "SharePoint Group");
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // Empty groups still produce records, with a null user so that
                        // GetRoleDefinitions writes an empty Member element.
                        spRoleassCollection = this.spList.RoleAssignments;
                        foreach (SPRoleAssignment spRoleAssignment in spRoleassCollection)
                        {
                            if (spGroup.ID == spRoleAssignment.Member.ID)
                            {
                                SPRoleDefinitionBindingCollection = spRoleAssignment.RoleDefinitionBindings;
                                foreach (SPRoleDefinition spRoleDef in SPRoleDefinitionBindingCollection)
                                {
                                    status = this.GetRoleDefinitions(spRoleDef, null, spGroup, false, "", "SharePoint Group");
                                }
                            }
                        }
                    }
                }
                // The member list is shared across users and cleared before each lookup so that
                // members never carry over between users.
                List<string> memberCollection = new List<string>();
                string accountType;
                foreach (SPUser spUser in users)
                {
                    memberCollection.Clear();
                    accountType = GetAccounttype(spUser, memberCollection);
                    // An empty list means either a plain user or a domain group whose members
                    // could not be resolved. Both produce one record per binding with an empty
                    // Member.
                    if (memberCollection.Count == 0)
                    {
                        spRoleassCollection = this.spList.RoleAssignments;
                        foreach (SPRoleAssignment spRoleAssignment in spRoleassCollection)
                        {
                            if (spUser.ID == spRoleAssignment.Member.ID)
                            {
                                SPRoleDefinitionBindingCollection = spRoleAssignment.RoleDefinitionBindings;
                                foreach (SPRoleDefinition spRoleDef in SPRoleDefinitionBindingCollection)
                                {
                                    status = this.GetRoleDefinitions(spRoleDef, spUser, null, true, "", accountType);
                                }
                            }
                        }
                        spRoleassCollection = null;
                    }
                    else
                    {
                        // Each resolved member repeats the whole assignment scan. An AD group with
                        // 3 resolved members and 2 bound role definitions produces 6
                        // RoleDefinition records, each naming one member.
                        foreach (string member in memberCollection)
                        {
                            spRoleassCollection = this.spList.RoleAssignments;
                            foreach (SPRoleAssignment spRoleAssignment in spRoleassCollection)
                            {
                                if (spUser.ID == spRoleAssignment.Member.ID)
                                {
                                    SPRoleDefinitionBindingCollection = spRoleAssignment.RoleDefinitionBindings;
                                    foreach (SPRoleDefinition spRoleDef in SPRoleDefinitionBindingCollection)
                                    {
                                        status = this.GetRoleDefinitions(spRoleDef, spUser, null, true, member.ToString(), accountType);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebdataCollector", "OnCollect Site Permission", new string[] { ex.Message });


            }
            finally
            {
                this.XmlWriter2.WriteEndElement();
            }
            // Holds the last GetRoleDefinitions result, or false if no record was written.
            return status;
        }

        /// <summary>
        /// Returns "AD group" for a domain group and "User" otherwise. For a domain group it also
        /// fills memberCollection with the group's directory members when the job supplies a
        /// catalog server name. Errors are logged with the user's name and do not propagate, so the
        /// caller sees whatever label was set before the failure.
        /// </summary>
        private string GetAccounttype(SPUser spUser, List<string> memberCollection)
        {
            string accountType = "";
            try
            {
                // Only domain groups need a directory lookup. Plain users are labelled right away
                // and leave memberCollection untouched.
                if (spUser.IsDomainGroup)
                {
                    accountType = "AD group";
                    string GCName = "";
                    string userName = "";
                    string password = "";

                    // The job's NonHostHeaderUrl is used as the global catalog server name. When
                    // it is empty, no lookup happens and the member list stays empty.
                    GCName = this.jobData.NonHostHeaderUrl;
                    if (!string.IsNullOrEmpty(GCName))
                    {
                        string sidValue = null;
                        XmlDocument doc = new XmlDocument();
                        // The user's XML is parsed to read the group's SID attribute, which is the
                        // key for the directory search.
                        doc.LoadXml(spUser.Xml);

                        if (doc == null)
                        { ErrorLogHost.ErrorLogger.GetInstance().LogMessage("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", new string[0]); }
                        else
                        {
                            // Reads the Sid attribute from the document's first child. A missing
                            // attribute throws a NullReferenceException here, which the outer
                            // catch logs.
                            sidValue = doc.FirstChild.Attributes["Sid"].Value.ToString();
                            if (string.IsNullOrEmpty(sidValue))
                            {
                                // When the XML gives no SID, the text after the first '|' in the
                                // login name is used. A login name without a '|' throws here and
                                // is logged.
                                sidValue = spUser.LoginName.Split('|')[1];
                            }

                            // The lookup adds member names to memberCollection. The caller reads
                            // that list after this method returns.
                            this.GetADGroupMembers(GCName, userName, password, spUser.Name, sidValue, ref memberCollection);
                        }
                        doc = null;

                    }
                }
                else
                {
                    accountType = "User";
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("SiteReportCategory", "GetAccountType()", new string[] { ex.Message + " - " + spUser.Name });

            }
            // Returns the label set in the branch that ran. An exception inside the domain-group
            // branch still returns "AD group".
            return accountType;
        }

        /// <summary>
        /// Finds a group in the global catalog by SID and adds one entry per member to
        /// memberCollection. A member's name is taken from its CN and translated to DOMAIN\account
        /// form when the CN is an account SID. Each bind and search step has its own catch, so
        /// failures are logged with the path involved and the list can end up empty or partial
        /// without any exception reaching the caller.
        /// </summary>
        public void GetADGroupMembers(string GCName, string userName, string password, string groupName, string sidValue, ref List<string> memberCollection)
        {
            System.DirectoryServices.DirectoryEntry obGCEntry = null;
            System.DirectoryServices.DirectorySearcher searchGC = null;
            string gcPath = "";
            string searchRootPath = "";
            // The search loads only the name, SID and member attributes, and only member is read
            // from the results.
            string[] attributesToReturn = { "name", "objectsid", "member" };
            // The SID is escaped before it goes into the filter, so characters such as '*' or
            // parentheses are matched literally and do not change the filter's structure.
            string strFilter = "(&(ObjectClass=group)(objectSid=" + (EscapeLdapFilterValue(sidValue) + "))");
            string memberName = "";
            gcPath = "GC://" + GCName;

            if (!string.IsNullOrEmpty(GCName))
                gcPath = gcPath + "/";

            gcPath = gcPath + "RootDSE";

            //Bind to the object.
            try
            {
                obGCEntry = new System.DirectoryServices.DirectoryEntry(gcPath);
                try
                {
                    // The default naming context gives the root for the search. If it cannot be
                    // read, searchRootPath stays empty and the search path falls back to the bare
                    // catalog path.
                    searchRootPath = obGCEntry.Properties["DefaultNamingContext"].Value.ToString();
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in retrieving naming context", ex.Message, gcPath });

                }
                gcPath = "GC://" + GCName;

                if (!string.IsNullOrEmpty(searchRootPath))
                {
                    if (!string.IsNullOrEmpty(GCName))
                        gcPath = gcPath + "/";
                    gcPath = gcPath + searchRootPath;
                }
                obGCEntry = null;
                try
                {
                    obGCEntry = new System.DirectoryServices.DirectoryEntry(gcPath);
                    try
                    {
                        // The subtree scope searches everything below the naming context for a
                        // group whose objectSid equals the given SID.
                        searchGC = new System.DirectoryServices.DirectorySearcher(obGCEntry, strFilter, attributesToReturn, System.DirectoryServices.SearchScope.Subtree);
                        try
                        {
                            // FindAll runs the query. A result count of zero is logged as "no
                            // matching group" and leaves the list unchanged.
                            System.DirectoryServices.SearchResultCollection results = searchGC.FindAll();
                            if (results.Count >= 1)
                            {
                                foreach (System.DirectoryServices.SearchResult result in results)
                                {
                                    // A group with no member values is logged once per result and
                                    // adds nothing.
                                    if (result.Properties["member"].Count >= 1)
                                    {
                                        foreach (object groupMember in result.Properties["member"])
                                        {
                                            // Each member value is a distinguished name. If the
                                            // bind below fails, this DN is what gets added to the
                                            // list.
                                            memberName = groupMember.ToString();
                                            //Bind to the member object of the group.
                                            try
                                            {
                                                obGCEntry = null;
                                                gcPath = "LDAP://" + GCName;
                                                if (!string.IsNullOrEmpty(GCName))
                                                    gcPath = gcPath + "/";
                                                gcPath = gcPath + memberName;
                                                obGCEntry = new System.DirectoryServices.DirectoryEntry(gcPath);
                                                try
                                                {
                                                    memberName = obGCEntry.Name;
                                                    // The entry's Name is its relative name, such as
                                                    // "CN=abc". The start is the position after "CN="
                                                    // and the length is the name's length minus 3, so
                                                    // "CN=abc" (length 6) gives start 3 and length 3,
                                                    // which is "abc".
                                                    memberName = memberName.Substring(memberName.IndexOf("CN=") + 3, memberName.Length - 3);

                                                    SecurityIdentifier sid = null;
                                                    Type ntAccountType = typeof(NTAccount);
                                                    IdentityReference id = null;

                                                    try
                                                    {
                                                        // A CN that is a SID string parses, and account SIDs
                                                        // are translated to a DOMAIN\account name. Any other
                                                        // CN makes the constructor throw, which is logged,
                                                        // and the plain CN text is kept.
                                                        sid = new SecurityIdentifier(memberName);

                                                        if (sid.IsAccountSid())
                                                        {
                                                            id = sid.Translate(ntAccountType);
                                                            memberName = id.ToString();
                                                        }
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in finding name of SID", ex.Message, memberName });
                                                    }
                                                    ntAccountType = null;
                                                    id = null;
                                                    sid = null;

                                                    obGCEntry = null;
                                                }
                                                catch (Exception ex)
                                                {
                                                    ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in find of Native Path  to retrieve member properties", ex.Message, gcPath });

                                                }
                                            }

                                            catch (Exception ex)
                                            {
                                                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in find of ads path to retrieve member properties", ex.Message, gcPath });

                                            }

                                            // Runs for every member value, even when binding or
                                            // translation failed, so the list always has one entry
                                            // per member value found.
                                            memberCollection.Add(memberName);
                                        }
                                    }
                                    else
                                    {
                                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebDataCollector", "GetADGroupMembers()", new string[] { "No members found for the given group", groupName });

                                    }
                                }
                            }
                            else
                            {
                                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebDataCollector", "GetADGroupMembers()", new string[] { "No matching group found, since search result is zero", groupName });

                            }
                            // A SearchResultCollection holds directory resources, so it is
                            // disposed once its members have been read.
                            results.Dispose();
                            results = null;
                        }
                        catch (Exception ex)
                        {
                            ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in find of ads path to retrieve properties", ex.Message, gcPath });

                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in search of ads path to retrieve properties", ex.Message, gcPath });
                    }
                    searchGC = null;
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in binding to ads path to retrieve properties", ex.Message, gcPath });

                }
                obGCEntry = null;
            }
            catch (Exception ex)
            {
                // Reached only when even the first RootDSE entry could not be created. The list is
                // left as it was.
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in binding to ads path to retrieve naming context", ex.Message, gcPath });

            }
            obGCEntry = null;
        }

        /// <summary>
        /// Escapes the characters that have meaning in an LDAP search filter value. For example,
        /// "a*b(c)" becomes "a\2ab\28c\29".
        /// </summary>
        private static string EscapeLdapFilterValue(string value)
        {
            // Null or empty input is returned unchanged, so the filter gets an empty SID value.
            if (string.IsNullOrEmpty(value))
                return value;
            // The backslash is replaced first so that the backslashes added by the later
            // replacements are not escaped a second time.
            return value.Replace("\\", "\\5c").Replace("*", "\\2a").Replace("(", "\\28").Replace(")", "\\29").Replace("\0", "\\00");
        }

        /// <summary>
        /// Counts the elements at the root level of an XML fragment, where several sibling roots
        /// are allowed. For example, "&lt;FieldRef Name='A'/&gt;&lt;FieldRef Name='B'/&gt;" gives
        /// 2, and nested children are not counted. Malformed markup throws an XmlException to the
        /// caller.
        /// </summary>
        private static int CountTopLevelElements(string markup)
        {
            int count = 0;
            XmlReaderSettings settings = new XmlReaderSettings();
            // Fragment conformance lets the reader accept markup with several root elements, as
            // list view schema properties often have.
            settings.ConformanceLevel = ConformanceLevel.Fragment;
            using (XmlReader reader = XmlReader.Create(new System.IO.StringReader(markup), settings))
            {
                while (reader.Read())
                {
                    // Depth 0 limits the count to top-level elements. An empty string gives 0.
                    if (reader.NodeType == XmlNodeType.Element && reader.Depth == 0)
                        count++;
                }
            }
            return count;
        }

        /// <summary>
        /// Writes one RoleDefinition record with the definition's properties and the account type,
        /// then a nested Group or User element chosen by IsForUser. The outer element is closed in
        /// finally, and the method returns true even after a logged failure.
        /// </summary>
        private bool GetRoleDefinitions(SPRoleDefinition spRoleDefintion, SPUser spUser, SPGroup spGroup, bool IsForUser, string member, string accountType)
        {
            try
            {
                this.XmlWriter2.WriteStartElement("RoleDefinition");
                this.XmlWriter2.WriteElement<SPBasePermissions>("BasePermissions", spRoleDefintion.BasePermissions);
                this.XmlWriter2.WriteElement<string>("Description", spRoleDefintion.Description);
                this.XmlWriter2.WriteElement<bool>("Hidden", spRoleDefintion.Hidden);
                this.XmlWriter2.WriteElement<int>("Id", spRoleDefintion.Id);
                this.XmlWriter2.WriteElement<string>("Name", spRoleDefintion.Name);
                this.XmlWriter2.WriteElement<int>("Order", spRoleDefintion.Order);
                this.XmlWriter2.WriteElement<SPWeb>("ParentWeb", spRoleDefintion.ParentWeb);
                this.XmlWriter2.WriteElement<SPRoleType>("Type", spRoleDefintion.Type);
                this.XmlWriter2.WriteElement<string>("Xml", spRoleDefintion.Xml);
                this.XmlWriter2.WriteElement<string>("AccountType", accountType);
                // In group form, spGroup must not be null. spUser is optional and only supplies
                // the member's login name.
                if (!IsForUser)
                {
                    this.XmlWriter2.WriteStartElement("Group");
                    this.XmlWriter2.WriteElement<string>("Name", spGroup.Name);
                    this.XmlWriter2.WriteElement<Int32>("ID", spGroup.ID);
                    this.XmlWriter2.WriteElement<string>("Description", spGroup.Description);
                    this.XmlWriter2.WriteElement<SPMember>("Owner", spGroup.Owner);
                    // A group with no users is passed a null user and records an empty Member
                    // element.
                    if (spUser != null)
                    {
                        this.XmlWriter2.WriteElement<string>("Member", spUser.LoginName);
                    }
                    else
                    {
                        this.XmlWriter2.WriteElement<string>("Member", "");
                    }
                    this.XmlWriter2.WriteEndElement();
                }
                else
                {
                    // In user form, spUser must not be null. member holds the resolved AD member
                    // name, or is empty for plain users and for unresolved groups.
                    this.XmlWriter2.WriteStartElement("User");
                    this.XmlWriter2.WriteElement<string>("Name", spUser.Name);
                    this.XmlWriter2.WriteElement<Int32>("ID", spUser.ID);
                    this.XmlWriter2.WriteElement<string>("LoginName", spUser.LoginName);
                    this.XmlWriter2.WriteElement<string>("Member", member);
                    this.XmlWriter2.WriteEndElement();
                }

            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("WebDataCollector", "Collecting SitePermission", new string[] { ex.Message });

            }
            finally
            {

                // Closes the RoleDefinition element on every path. The nested Group or User
                // element is closed inside the try block.
                this.XmlWriter2.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Finds the list's .aspx items, opens each file's shared web part manager and writes one
        /// ListWebPart record per web part: name, job, site, type, charset, author and local create
        /// and modify times. Errors are caught per web part, per file and for the whole scan, so a
        /// bad page only skips itself. The method always returns true.
        /// </summary>
        private bool OnCollect(SPList spList, SPSite site, SPWeb web)
        {
            try
            {
                SPQuery query = new SPQuery();
                // The CAML query matches items whose File Type column, stored under the encoded
                // internal name File_x0020_Type, equals "aspx".
                query.Query = "<Where><Eq>" + "<FieldRef Name='File_x0020_Type'/>" + "<Value Type='Text'>aspx</Value>" + "</Eq></Where>";
                // The URLs are copied into a plain list first, and the files are then opened
                // through the web in a separate loop.
                SPListItemCollection collection = spList.GetItems(query);
                List<string> urlList = new List<string>();
                foreach (SPListItem item in collection)
                {
                    urlList.Add(item.Url);
                }

                for (int i = 0; i < urlList.Count; i++)
                {
                    try
                    {
                        SPFile oFile = web.GetFile(urlList[i]);
                        // Shared scope returns the web parts as every user sees them, without
                        // personal customizations. The using block disposes the manager after each
                        // page.
                        using (SPLimitedWebPartManager manager = oFile.GetLimitedWebPartManager(System.Web.UI.WebControls.WebParts.PersonalizationScope.Shared))
                        {
                            SPLimitedWebPartCollection webparts = manager.WebParts;
                            foreach (System.Web.UI.WebControls.WebParts.WebPart webpart in webparts)
                            {
                                try
                                {
                                    this.XmlWriter2.WriteStartElement("ListWebPart");
                                    // A web part with an empty title falls back to its subtitle
                                    // for the name.
                                    if (webpart.Title != "")
                                    {
                                        this.XmlWriter2.WriteElement<string>("WebPartName", webpart.Title.ToString());
                                    }
                                    else
                                    {
                                        this.XmlWriter2.WriteElement<string>("WebPartName", webpart.Subtitle);
                                    }

                                    this.XmlWriter2.WriteElement<string>("JobId", this.jobData.JobID);
                                    this.XmlWriter2.WriteElement<string>("SiteUrl", this.spWeb.Url);
                                    string webPartType = "";
                                    // The type is classified by namespace prefix. For example,
                                    // "Microsoft.SharePoint.WebPartPages.XsltListViewWebPart" is
                                    // "Out of box", and any type whose full name does not start
                                    // with "MICROSOFT" (ignoring case) is "Custom".
                                    if (webpart.GetType().FullName.ToString().ToUpper().StartsWith("MICROSOFT"))
                                    {
                                        webPartType = "Out of box";
                                    }
                                    else
                                    {
                                        webPartType = "Custom";
                                    }
                                    this.XmlWriter2.WriteElement<string>("WebPartType", webPartType);
                                    this.XmlWriter2.WriteElement<string>("CharSetName", oFile.CharSetName);
                                    string author = oFile.Author.ToString();
                                    // Keeps the text after the last '#'. Text such as "12;#Name"
                                    // becomes "Name", and text without a '#' is kept whole because
                                    // LastIndexOf returns -1 and Substring(0) is used.
                                    author = author.Substring(author.LastIndexOf("#") + 1);
                                    this.XmlWriter2.WriteElement<string>("Author", author);
                                    // File times are stored in UTC and converted to the web's
                                    // regional time zone before being written.
                                    this.XmlWriter2.WriteElement<DateTime>("TimeCreated", this.spWeb.RegionalSettings.TimeZone.UTCToLocalTime(oFile.TimeCreated));
                                    this.XmlWriter2.WriteElement<DateTime>("TimeLastModified", this.spWeb.RegionalSettings.TimeZone.UTCToLocalTime(oFile.TimeLastModified));
                                    this.XmlWriter2.WriteEndElement();
                                }
                                catch (Exception ex)
                                {
                                    // A failure here skips only this web part. Its ListWebPart
                                    // element may be left open, because no finally block closes
                                    // it.
                                    ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Collecting List WebParts", new string[] { ex.Message });
                                }

                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A file that cannot be opened or has no web part manager is logged, and
                        // the loop moves on to the next URL.
                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Collecting List WebParts", new string[] { ex.Message });
                    }
                }
            }
            catch (Exception ex)
            {
                this.SendProgress(new string[] { "ListWebParts", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Collecting WebPart data", new string[] { ex.Message });

            }
            return true;
        }

        /// <summary>
        /// Function to collect the generel data.
        /// </summary>
        /// <returns>True if the process succeeds, False otherwise.</returns>
        private bool OnCollect(SPList spList)
        {
            // Writes the list's general properties as flat elements directly inside the List
            // element. One try block covers them all, so a failing property stops the remaining
            // writes. Elements already written stay in the output, and the method still returns
            // true.
            try
            {
                // The wrapper properties used below, such as EntityTypeName and ReadOnlyUI, read
                // this.spList, so it is set to the argument first to keep them consistent with
                // spList.
                this.spList = spList;
                this.XmlWriter2.WriteElement<string>("JobId", this.jobData.JobID);
                this.XmlWriter2.WriteElement<Guid>("ID", spList.ID);
                // A missing alert template is written as an empty string, so the element is always
                // present.
                if (spList.AlertTemplate != null)
                    this.XmlWriter2.WriteElement<string>("AlertTemplate", spList.AlertTemplate.DisplayName);
                else
                    this.XmlWriter2.WriteElement<string>("AlertTemplate", "");

                this.XmlWriter2.WriteElement<bool>("AllowContentTypes", spList.AllowContentTypes);
                this.XmlWriter2.WriteElement<bool>("AllowDeletion", spList.AllowDeletion);
                this.XmlWriter2.WriteElement<bool>("AllowEveryoneViewItems", spList.AllowEveryoneViewItems);
                this.XmlWriter2.WriteElement<bool>("AllowMultiResponses", spList.AllowMultiResponses);
                this.XmlWriter2.WriteElement<bool>("AllowRssFeeds", spList.AllowRssFeeds);
                string allRoles = string.Empty;
                // Names are joined with a trailing comma that is kept, for example "Full
                // Control,Read,". The permission records trim that comma.
                foreach (SPRoleDefinition spRoledef in this.AllRolesForCurrentUser)
                {
                    allRoles = allRoles + spRoledef.Name + ",";

                }
                this.XmlWriter2.WriteElement<string>("AllRolesForCurrentUser", allRoles);
                this.XmlWriter2.WriteElement<SPUser>("Author", spList.Author);
                this.XmlWriter2.WriteElement<string>("BaseType", spList.BaseType.ToString());
                this.XmlWriter2.WriteElement<bool>("CanReceiveEmail", spList.CanReceiveEmail);
                this.XmlWriter2.WriteElement<bool>("ContentTypesEnabled", spList.ContentTypesEnabled);
                this.XmlWriter2.WriteElement<string>("DefaultDisplayFormUrl", spList.DefaultDisplayFormUrl);
                this.XmlWriter2.WriteElement<string>("DefaultEditFormUrl", spList.DefaultEditFormUrl);
                this.XmlWriter2.WriteElement<bool>("DefaultItemOpenUseListSetting", spList.DefaultItemOpenUseListSetting);
                this.XmlWriter2.WriteElement<string>("DefaultNewFormUrl", spList.DefaultNewFormUrl);
                this.XmlWriter2.WriteElement<string>("DefaultViewUrl", spList.DefaultViewUrl);
                this.XmlWriter2.WriteElement<string>("Direction", spList.Direction);
                this.XmlWriter2.WriteElement<bool>("DisableGridEditing", spList.DisableGridEditing);
                this.XmlWriter2.WriteElement<string>("DraftVersionVisibility", spList.DraftVersionVisibility.ToString());
                this.XmlWriter2.WriteElement<string>("EmailAlias", spList.EmailAlias);
                // Several element names differ from the property names they hold. For example,
                // EmailNotificationEnabled comes from EnableAssignToEmail, ContentApprovalEnabled
                // from EnableModeration, RSSSyndicationEnabled from EnableSyndication and
                // VersioningEnabled from EnableVersioning.
                this.XmlWriter2.WriteElement<bool>("EmailNotificationEnabled", spList.EnableAssignToEmail);
                this.XmlWriter2.WriteElement<bool>("EnableAttachments", spList.EnableAttachments);
                this.XmlWriter2.WriteElement<bool>("ListDeployedWithDependentList", spList.EnableDeployWithDependentList);
                this.XmlWriter2.WriteElement<bool>("EnableFolderCreation", spList.EnableFolderCreation);
                this.XmlWriter2.WriteElement<bool>("EnableMinorVersions", spList.EnableMinorVersions);
                this.XmlWriter2.WriteElement<bool>("ContentApprovalEnabled", spList.EnableModeration);
                this.XmlWriter2.WriteElement<bool>("EnablePeopleSelector", spList.EnablePeopleSelector);
                this.XmlWriter2.WriteElement<bool>("EnableResourceSelector", spList.EnableResourceSelector);
                this.XmlWriter2.WriteElement<bool>("EnableSchemaCaching", spList.EnableSchemaCaching);
                this.XmlWriter2.WriteElement<bool>("RSSSyndicationEnabled", spList.EnableSyndication);
                this.XmlWriter2.WriteElement<bool>("EnableThrottling", spList.EnableThrottling);
                this.XmlWriter2.WriteElement<bool>("VersioningEnabled", spList.EnableVersioning);
                this.XmlWriter2.WriteElement<bool>("EnforceDataValidation", spList.EnforceDataValidation);
                this.XmlWriter2.WriteElement<string>("EntityTypeName", this.EntityTypeName);
                this.XmlWriter2.WriteElement<bool>("ExcludeFromTemplate", spList.ExcludeFromTemplate);
                this.XmlWriter2.WriteElement<bool>("FetchPropertyBagForListView", this.FetchPropertyBagForListView);
                // A null folder or form collection is written as a count of 0 instead of failing.
                this.XmlWriter2.WriteElement<int>("FoldersCount", spList.Folders == null ? 0 : spList.Folders.Count);
                this.XmlWriter2.WriteElement<bool>("ForceCheckout", spList.ForceCheckout);
                this.XmlWriter2.WriteElement<bool>("ForceDefaultContentType", spList.ForceDefaultContentType);
                this.XmlWriter2.WriteElement<int>("FormsCount", spList.Forms == null ? 0 : spList.Forms.Count);
                this.XmlWriter2.WriteElement<bool>("HasExternalDataSource", spList.HasExternalDataSource);
                this.XmlWriter2.WriteElement<bool>("HasUniqueRoleAssignments", spList.HasUniqueRoleAssignments);
                this.XmlWriter2.WriteElement<bool>("Hidden", spList.Hidden);
                this.XmlWriter2.WriteElement<string>("ImageUrl", spList.ImageUrl);
                this.XmlWriter2.WriteElement<bool>("IsInformationRightsManagementEnabled", spList.IrmEnabled);
                this.XmlWriter2.WriteElement<bool>("IsInformationRightsManagementExpired", spList.IrmExpire);
                this.XmlWriter2.WriteElement<bool>("IsInformationRightsManagementRejectionEnabled", spList.IrmReject);
                this.XmlWriter2.WriteElement<bool>("IsApplicationList", spList.IsApplicationList);
                this.XmlWriter2.WriteElement<bool>("IsSiteAssetsLibrary", spList.IsSiteAssetsLibrary);
                this.XmlWriter2.WriteElement<bool>("IsThrottled", spList.IsThrottled);
                this.XmlWriter2.WriteElement<int>("ItemCount", spList.ItemCount);
                
                this.XmlWriter2.WriteElement<DateTime>("LastItemDeletedDate", spList.LastItemDeletedDate);
                this.XmlWriter2.WriteElement<DateTime>("LastItemModifiedDate", spList.LastItemModifiedDate);
                this.XmlWriter2.WriteElement<string>("ListItemEntityTypeFullName", this.ListItemEntityTypeFullName);
                this.XmlWriter2.WriteElement<int>("MajorVersionLimit", spList.MajorVersionLimit);
                this.XmlWriter2.WriteElement<int>("MajorWithMinorVersionsLimit", spList.MajorWithMinorVersionsLimit);
                this.XmlWriter2.WriteElement<string>("MobileDefaultDisplayFormUrl", spList.MobileDefaultDisplayFormUrl);
                this.XmlWriter2.WriteElement<string>("MobileDefaultEditFormUrl", spList.MobileDefaultEditFormUrl);
                this.XmlWriter2.WriteElement<string>("MobileDefaultNewFormUrl", spList.MobileDefaultNewFormUrl);
                this.XmlWriter2.WriteElement<SPView>("MobileDefaultView", spList.MobileDefaultView);
                this.XmlWriter2.WriteElement<string>("MobileDefaultViewUrl", spList.MobileDefaultViewUrl);
                this.XmlWriter2.WriteElement<bool>("IsListInWokspaceSiteContainsMultipleInstance", spList.MultipleDataList);
                this.XmlWriter2.WriteElement<bool>("NavigateForFormsPages", spList.NavigateForFormsPages);
                this.XmlWriter2.WriteElement<bool>("NeedUpdateSiteClientTag", this.NeedUpdateSiteClientTag);
                this.XmlWriter2.WriteElement<bool>("NoCrawl", spList.NoCrawl);
                this.XmlWriter2.WriteElement<bool>("IsAppearsInQuickLaunch", spList.OnQuickLaunch);
                this.XmlWriter2.WriteElement<bool>("IsReorderItemsEnabled", spList.Ordered);
                this.XmlWriter2.WriteElement<string>("ParentWeb", spList.ParentWeb.Title);
                this.XmlWriter2.WriteElement<Guid>("ParentWebID", spList.ParentWeb.ID);
                this.XmlWriter2.WriteElement<string>("ParentWebUrl", spList.ParentWebUrl);
                this.XmlWriter2.WriteElement<bool>("ReadOnlyUI", this.ReadOnlyUI);
                // Read and write security are written as their raw integer settings, with no
                // translation to labels.
                this.XmlWriter2.WriteElement<int>("ReadSecuritySettings", spList.ReadSecurity);
                this.XmlWriter2.WriteElement<bool>("RequestAccessEnabled", spList.RequestAccessEnabled);
                this.XmlWriter2.WriteElement<bool>("IsRestrictedToAccessTemplate", spList.RestrictedTemplateList);
                this.XmlWriter2.WriteElement<bool>("IsRestrictUserUpdates", this.RestrictUserUpdates);
                this.XmlWriter2.WriteElement<SPFolder>("RootFolder", spList.RootFolder);
                this.XmlWriter2.WriteElement<bool>("RootWebOnly", spList.RootWebOnly);
                this.XmlWriter2.WriteElement<bool>("IsServerTemplateFolderCreationEnabled", spList.ServerTemplateCanCreateFolders);
                this.XmlWriter2.WriteElement<bool>("ShowUser", spList.ShowUser);
                // As with the alert template, a missing SMS template gives an empty string.
                if (spList.SmsAlertTemplate != null)
                    this.XmlWriter2.WriteElement<string>("SmsAlertTemplate", spList.SmsAlertTemplate.Name);
                else
                    this.XmlWriter2.WriteElement<string>("SmsAlertTemplate", "");
                this.XmlWriter2.WriteElement<string>("Title", spList.Title);
                // TitleResource is dereferenced without a null check. A null value throws, and the
                // remaining properties after it are skipped.
                this.XmlWriter2.WriteElement<string>("TitleResource", spList.TitleResource.Name);
                this.XmlWriter2.WriteElement<bool>("UseFormsForDisplay", spList.UseFormsForDisplay);
                this.XmlWriter2.WriteElement<string>("ValidationFormula", spList.ValidationFormula);
                this.XmlWriter2.WriteElement<string>("ValidationMessage", spList.ValidationMessage);
                this.XmlWriter2.WriteElement<int>("Version", spList.Version);
                this.XmlWriter2.WriteElement<int>("WriteSecuritySettings", spList.WriteSecurity);
            }
            catch (Exception ex)
            {
                this.SendProgress(new string[] { "List", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Collecting General data", new string[] { ex.Message, ex.StackTrace });
            }
            // Always returns true. Failures show up only through SendProgress and the error log.
            return true;
        }

        /// <summary>
        /// Function to collect the Form data.
        /// </summary>
        /// <returns>True if the process succeeds, False otherwise.</returns>
        private bool OnCollect(SPFormCollection spFormCollection)
        {
            // Writes a Forms element with one Form per list form: ID, URLs, template name and page
            // type. Both elements are closed in finally blocks, so a failing form or enumeration
            // still leaves the XML balanced. Always returns true.
            try
            {
                this.XmlWriter2.WriteStartElement("Forms");
                int count = 0;
                foreach (SPForm form in spFormCollection)
                {
                    int totalCount = spFormCollection.Count;
                    try
                    {
                        // Each Form element is opened inside the try block and closed in its
                        // finally block, so a property failure skips only the rest of that form.
                        this.XmlWriter2.WriteStartElement("Form");
                        this.XmlWriter2.WriteElement<Guid>("Id", form.ID);
                        this.XmlWriter2.WriteElement<string>("MobileUrl", form.MobileUrl);
                        this.XmlWriter2.WriteElement<string>("ServerRelativeUrl", form.ServerRelativeUrl);
                        this.XmlWriter2.WriteElement<string>("TemplateName", form.TemplateName);
                        this.XmlWriter2.WriteElement<PAGETYPE>("Type", form.Type);
                        this.XmlWriter2.WriteElement<string>("Url", form.Url);
                    }
                    catch (Exception ex)
                    {
                        this.SendProgress(new string[] { "ListForms", ex.Message });
                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Collecting Form data", new string[] { ex.Message, ex.StackTrace });
                    }
                    finally
                    {
                        this.XmlWriter2.WriteEndElement();
                        count++;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Enumarating Forms", new string[] { ex.Message });
            }
            finally
            {
                // Closes Forms even when enumerating the collection throws.
                this.XmlWriter2.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Function to collect the Views data.
        /// </summary>
        /// <returns>True if the process succeeds, False otherwise.</returns>
        private bool OnCollect(SPViewCollection spViewCollection)
        {
            // Writes a Views element with one View record per list view. Progress is reported per
            // view when the scan level is List. Failures are handled per view and for the whole
            // enumeration, and the method always returns true.
            try
            {
                this.XmlWriter2.WriteStartElement("Views");
                int count = 0;
                int remainingCount = 0;
                foreach (SPView view in spViewCollection)
                {
                    // remainingCount is computed before the view is written. With 4 views, the
                    // first iteration reports count 0 and remaining 4.
                    remainingCount = spViewCollection.Count - count;
                    if (this.jobData.ScanLevel == "List")
                    {
                        if (this.jobData.IsSingleThreaded)
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting " + count + " of " + spViewCollection.Count + "Views", Convert.ToUInt64(spViewCollection.Count), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 67, Convert.ToInt32(this.jobData.JobID), "List Views");
                            this.SendProcessStatus(_processRecord);
                        }
                        else
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting " + count + " of " + spViewCollection.Count + "Views", Convert.ToUInt64(spViewCollection.Count), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 67, Convert.ToInt32(this.jobData.JobID), "List Views");
                            SendProcessStatus(_processRecord);
                        }
                    }
                    try
                    {
                        this.XmlWriter2.WriteStartElement("View");
                        this.XmlWriter2.WriteElement<Guid>("ID", view.ID);
                        this.XmlWriter2.WriteElement<string>("Title", view.Title);
                        // The Aggregations markup is reduced to the number of its top-level
                        // elements. Null gives an empty string, and markup such as "<FieldRef
                        // Name='Amount' Type='SUM'/>" gives "1".
                        this.XmlWriter2.WriteElement<string>("ColumnsUsedInThisView", view.Aggregations == null ? string.Empty : CountTopLevelElements(view.Aggregations).ToString());
                        this.XmlWriter2.WriteElement<string>("BaseViewID", view.BaseViewID);
                        this.XmlWriter2.WriteElement<SPContentTypeId>("ContentTypeId", view.ContentTypeId);
                        this.XmlWriter2.WriteElement<bool>("DefaultView", view.DefaultView);
                        this.XmlWriter2.WriteElement<bool>("DefaultViewForContentType", view.DefaultViewForContentType);
                        this.XmlWriter2.WriteElement<bool>("IsViewModifiedInHTMLEditor", view.EditorModified);
                        // Formats and Joins are reduced the same way. Malformed markup throws from
                        // CountTopLevelElements, and the per-view catch logs it.
                        this.XmlWriter2.WriteElement<string>("FormatsCount", view.Formats == null ? string.Empty : CountTopLevelElements(view.Formats).ToString());
                        this.XmlWriter2.WriteElement<bool>("Hidden", view.Hidden);
                        this.XmlWriter2.WriteElement<string>("ImageUrl", view.ImageUrl);
                        this.XmlWriter2.WriteElement<bool>("IncludeRootFolder", view.IncludeRootFolder);
                        this.XmlWriter2.WriteElement<string>("InlineEditModeEnabled", view.InlineEdit);
                        this.XmlWriter2.WriteElement<string>("JoinsCount", view.Joins == null ? string.Empty : CountTopLevelElements(view.Joins).ToString());
                        this.XmlWriter2.WriteElement<string>("DocumentLevelInView", view.Level.ToString());
                        this.XmlWriter2.WriteElement<string>("Method", view.Method);
                        this.XmlWriter2.WriteElement<bool>("MobileDefaultView", view.MobileDefaultView);
                        this.XmlWriter2.WriteElement<uint>("MobileItemLimit", view.MobileItemLimit);
                        this.XmlWriter2.WriteElement<string>("MobileSimpleViewField", view.MobileSimpleViewField);
                        this.XmlWriter2.WriteElement<Uri>("MobileUrl", view.MobileUrl);
                        this.XmlWriter2.WriteElement<bool>("MobileView", view.MobileView);
                        this.XmlWriter2.WriteElement<string>("ContentApprovelType", view.ModerationType);
                        this.XmlWriter2.WriteElement<string>("TypeOfApplicationToEditView", view.OpenApplicationExtension);
                        this.XmlWriter2.WriteElement<bool>("ItemsCanBeReordered", view.OrderedView);
                        this.XmlWriter2.WriteElement<bool>("IsItemsDisplayedPageByPage", view.Paged);
                        this.XmlWriter2.WriteElement<bool>("IsPersonalView", view.PersonalView);
                        this.XmlWriter2.WriteElement<bool>("IsReadOnlyView", view.ReadOnlyView);
                        this.XmlWriter2.WriteElement<bool>("IsViewSupportRecurrence", view.RecurrenceRowset);
                        this.XmlWriter2.WriteElement<bool>("RequiresClientIntegration", view.RequiresClientIntegration);
                        this.XmlWriter2.WriteElement<uint>("RowLimit", view.RowLimit);
                        this.XmlWriter2.WriteElement<string>("RowLimitExceeded", view.RowLimitExceeded);
                        this.XmlWriter2.WriteElement<SPViewScope>("Scope", view.Scope);
                        this.XmlWriter2.WriteElement<string>("ServerRelativeUrl", view.ServerRelativeUrl);
                        this.XmlWriter2.WriteElement<bool>("IsTabularView", view.TabularView);
                        this.XmlWriter2.WriteElement<bool>("Threaded", view.Threaded);
                        this.XmlWriter2.WriteElement<string>("ToolbarTemplateName", view.ToolbarTemplateName);
                        this.XmlWriter2.WriteElement<string>("ToolbarType", view.ToolbarType);
                        this.XmlWriter2.WriteElement<string>("Type", view.Type);
                        this.XmlWriter2.WriteElement<string>("Url", view.Url);
                        this.XmlWriter2.WriteElement<string>("XslLink", view.XslLink);
                    }
                    catch (Exception ex)
                    {
                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Collecting View data", new string[] { ex.Message });
                    }
                    finally
                    {
                        // The View element is closed and count advanced even after a property
                        // failure, so later progress numbers stay in step.
                        this.XmlWriter2.WriteEndElement();
                        count++;
                    }
                }
            }
            catch (Exception ex)
            {
                this.SendProgress(new string[] { "ListViews", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Enumarating Views", new string[] { ex.Message });
            }
            finally
            {
                // Closes Views on every path, including when enumeration itself fails.
                this.XmlWriter2.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Function to collect the Workflows data.
        /// </summary>
        /// <returns>True if the process succeeds, False otherwise.</returns>
        private bool OnCollect(SPWorkflowAssociationCollection spWorkflowAssociationCollection)
        {
            // Writes a WorkflowAssociations element with one Workflow record per association on
            // the list. Each record holds its start options, template, dates, lists, the author
            // login when found, and the manual permissions. Failures are reported and logged per
            // association, and the method always returns true.
            try
            {
                this.XmlWriter2.WriteStartElement("WorkflowAssociations");
                int count = 0;
                int remainingCount = 0;

                foreach (SPWorkflowAssociation spWorkflowAssociation in spWorkflowAssociationCollection)
                {
                    // count is not advanced in this loop, so remainingCount stays equal to the
                    // collection size and every progress record reports count 0.
                    remainingCount = spWorkflowAssociationCollection.Count - count;
                    if (this.jobData.ScanLevel == "List")
                    {
                        if (this.jobData.IsSingleThreaded)
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting" + count + "of " + spWorkflowAssociationCollection.Count + " Workflow Associations", Convert.ToUInt64(spWorkflowAssociationCollection.Count), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 72, Convert.ToInt32(this.jobData.JobID), "List Workflow Associations");
                            this.SendProcessStatus(_processRecord);
                        }
                        else
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting" + count + "of " + spWorkflowAssociationCollection.Count + " Workflow Associations", Convert.ToUInt64(spWorkflowAssociationCollection.Count), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 72, Convert.ToInt32(this.jobData.JobID), "List Workflow Associations");
                            SendProcessStatus(_processRecord);
                        }
                    }
                    try
                    {
                        // Assigned first so that PermissionsManual reflects the association being
                        // written.
                        this.spWorkflowAssociation = spWorkflowAssociation;
                        this.XmlWriter2.WriteStartElement("Workflow");
                        this.XmlWriter2.WriteElement<bool>("AllowAsyncManualStart", spWorkflowAssociation.AllowAsyncManualStart);
                        this.XmlWriter2.WriteElement<bool>("AllowManualStart", spWorkflowAssociation.AllowManual);
                        // The author ID is resolved against the site collection's users. The Author
                        // element is written only when a user is found.
                        SPUser user = null;
                        try
                        {
                            user = spWeb.SiteUsers.GetByID(spWorkflowAssociation.Author);
                        }
                        catch (SPException)
                        {
                        }
                        if (user != null)
                            this.XmlWriter2.WriteElement<string>("Author", user.LoginName);
                        this.XmlWriter2.WriteElement<int>("AutoCleanupDays", spWorkflowAssociation.AutoCleanupDays);
                        this.XmlWriter2.WriteElement<bool>("AutoStartOnItemChange", spWorkflowAssociation.AutoStartChange);
                        this.XmlWriter2.WriteElement<bool>("AutoStartOnItemCreate", spWorkflowAssociation.AutoStartCreate);
                        // BaseTemplate is dereferenced without a null check. A null template
                        // throws, and the remaining elements of this record are skipped.
                        this.XmlWriter2.WriteElement<string>("WorkflowTemplate", spWorkflowAssociation.BaseTemplate.Name);
                        this.XmlWriter2.WriteElement<string>("Description", spWorkflowAssociation.Description);
                        this.XmlWriter2.WriteElement<bool>("CompressInstanceData", spWorkflowAssociation.CompressInstanceData);
                        this.XmlWriter2.WriteElement<bool>("ContentTypePushDown", spWorkflowAssociation.ContentTypePushDown);
                        this.XmlWriter2.WriteElement<DateTime>("Created", spWorkflowAssociation.Created);
                        this.XmlWriter2.WriteElement<bool>("Enabled", spWorkflowAssociation.Enabled);
                        this.XmlWriter2.WriteElement<bool>("IsGloballyEnabled", spWorkflowAssociation.GloballyEnabled);
                        this.XmlWriter2.WriteElement<Guid>("Id", spWorkflowAssociation.Id);
                        this.XmlWriter2.WriteElement<string>("InstantiationUrl", spWorkflowAssociation.InstantiationUrl);
                        this.XmlWriter2.WriteElement<string>("InternalName", spWorkflowAssociation.InternalName);
                        this.XmlWriter2.WriteElement<bool>("MarkedForDelete", spWorkflowAssociation.MarkedForDelete);
                        this.XmlWriter2.WriteElement<DateTime>("Modified", spWorkflowAssociation.Modified);
                        this.XmlWriter2.WriteElement<string>("WorkFlowName", spWorkflowAssociation.Name);
                        this.XmlWriter2.WriteElement<string>("HistoryList", spWorkflowAssociation.HistoryListTitle);
                        this.XmlWriter2.WriteElement<string>("TaskList", spWorkflowAssociation.TaskListTitle);
                        this.XmlWriter2.WriteElement<string>("Permissions", spWorkflowAssociation.PermissionsManual.ToString());
                    }
                    catch (Exception ex)
                    {
                        this.SendProgress(new string[] { "ListWorkflows", ex.Message });
                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Collecting Workflows data", new string[] { ex.Message, ex.StackTrace });
                    }
                    finally
                    {
                        // Closes the Workflow element opened in the try block on every path.
                        this.XmlWriter2.WriteEndElement();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Enumarating Views", new string[] { ex.Message });
            }
            finally
            {
                // Closes WorkflowAssociations even when enumeration throws.
                this.XmlWriter2.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Function to collect the Usser Custom Actions data. 
        /// </summary>
        /// <returns>True if the process succeeds, False otherwise.</returns>
        private bool OnCollect(SPUserCustomActionCollection spUserCustomActionCollection)
        {
            // Writes a UserCustomActions element with one record per custom action registered on
            // the list: location, registration, scope, script source, sequence and URL. Progress
            // and error handling follow the same pattern as views, and the method always returns
            // true.
            try
            {
                this.XmlWriter2.WriteStartElement("UserCustomActions");
                int count = 0;
                int remainingCount = 0;
                foreach (SPUserCustomAction spUserCustomAction in spUserCustomActionCollection)
                {
                    // With 3 actions the progress records read count 0, 1, 2 with remaining 3, 2,
                    // 1, because count is advanced in the finally block.
                    remainingCount = spUserCustomActionCollection.Count - count;
                    if (this.jobData.ScanLevel == "List")
                    {
                        if (this.jobData.IsSingleThreaded)
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting" + count + "of " + spUserCustomActionCollection.Count + "User CustomActions", Convert.ToUInt64(spUserCustomActionCollection.Count), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 57, Convert.ToInt32(this.jobData.JobID), "List User CustomActions");
                            this.SendProcessStatus(_processRecord);
                        }
                        else
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting" + count + "of " + spUserCustomActionCollection.Count + "User CustomActions", Convert.ToUInt64(spUserCustomActionCollection.Count), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 57, Convert.ToInt32(this.jobData.JobID), "List User CustomActions");
                            SendProcessStatus(_processRecord);
                        }
                    }
                    try
                    {
                        // Per-action failures are reported as ListUserCustomActions and logged.
                        // The finally block still closes this element.
                        this.XmlWriter2.WriteStartElement("UserCustomAction");
                        this.XmlWriter2.WriteElement<string>("Group", spUserCustomAction.Group);
                        this.XmlWriter2.WriteElement<Guid>("Id", spUserCustomAction.Id);
                        this.XmlWriter2.WriteElement<string>("ImageUrl", spUserCustomAction.ImageUrl);
                        this.XmlWriter2.WriteElement<string>("Location", spUserCustomAction.Location);
                        this.XmlWriter2.WriteElement<string>("Name", spUserCustomAction.Name);
                        this.XmlWriter2.WriteElement<string>("RegistrationId", spUserCustomAction.RegistrationId);
                        this.XmlWriter2.WriteElement<SPUserCustomActionRegistrationType>("RegistrationType", spUserCustomAction.RegistrationType);
                        this.XmlWriter2.WriteElement<SPUserCustomActionScope>("Scope", spUserCustomAction.Scope);
                        this.XmlWriter2.WriteElement<string>("ScriptSrc", spUserCustomAction.ScriptSrc);
                        this.XmlWriter2.WriteElement<int>("Sequence", spUserCustomAction.Sequence);
                        this.XmlWriter2.WriteElement<string>("Title", spUserCustomAction.Title);
                        this.XmlWriter2.WriteElement<string>("Url", spUserCustomAction.Url);
                        this.XmlWriter2.WriteElement<Version>("VersionOfUserCustomAction", spUserCustomAction.VersionOfUserCustomAction);
                    }
                    catch (Exception ex)
                    {
                        this.SendProgress(new string[] { "ListUserCustomActions", ex.Message });
                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Collecting UserCustomAction data", new string[] { ex.Message });
                    }
                    finally
                    {
                        this.XmlWriter2.WriteEndElement();
                        count++;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Enumarating UserCustomActions", new string[] { ex.Message });
            }
            finally
            {
                // Closes UserCustomActions on every path.
                this.XmlWriter2.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Function to collect Event Revivers data.
        /// </summary>
        /// <returns>True if the process succeeds, False otherwise.</returns>
        private bool OnCollect(SPEventReceiverDefinitionCollection spEventReceiverDefinitionCollection)
        {
            // Writes an EventReceivers element with one record per receiver on the list: identity,
            // assembly data, filter, host, synchronization, type and URL. Progress is reported per
            // receiver when the scan level is List, and failures are reported and logged at both
            // levels. Always returns true.
            try
            {
                this.XmlWriter2.WriteStartElement("EventReceivers");
                int count = 0;
                int remainingCount = 0;
                foreach (SPEventReceiverDefinition spEventReceiver in spEventReceiverDefinitionCollection)
                {
                    // Remaining counts down from the collection size, for example 2 then 1 for two
                    // receivers.
                    remainingCount = spEventReceiverDefinitionCollection.Count - count;
                    if (this.jobData.ScanLevel == "List")
                    {
                        if (this.jobData.IsSingleThreaded)
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting " + count + " of " + spEventReceiverDefinitionCollection.Count + " Event Receivers", Convert.ToUInt64(spEventReceiverDefinitionCollection.Count), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 42, Convert.ToInt32(this.jobData.JobID), "Event Receivers");
                            this.SendProcessStatus(_processRecord);
                        }
                        else
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting" + count + "of " + spEventReceiverDefinitionCollection.Count + " Event Receivers", Convert.ToUInt64(spEventReceiverDefinitionCollection.Count), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 42, Convert.ToInt32(this.jobData.JobID), "Event Receivers");
                            SendProcessStatus(_processRecord);
                        }
                    }
                    try
                    {
                        // This assignment must come before the Url element. The Url property reads
                        // this field, and writing Url first would record the previous receiver's
                        // URL or throw on the first one.
                        this.spEventReceiver = spEventReceiver;
                        this.XmlWriter2.WriteStartElement("EventReceiver");
                        this.XmlWriter2.WriteElement<Guid>("Id", spEventReceiver.Id);
                        this.XmlWriter2.WriteElement<string>("Name", spEventReceiver.Name);
                        this.XmlWriter2.WriteElement<string>("ContextItemUrl", spEventReceiver.ContextItemUrl);
                        this.XmlWriter2.WriteElement<int>("Credential", spEventReceiver.Credential);
                        this.XmlWriter2.WriteElement<string>("Data", spEventReceiver.Data);
                        this.XmlWriter2.WriteElement<string>("Filter", spEventReceiver.Filter);
                        this.XmlWriter2.WriteElement<SPEventHostType>("HostType", spEventReceiver.HostType);
                        this.XmlWriter2.WriteElement<SPEventReceiverSynchronization>("Synchronization", spEventReceiver.Synchronization);
                        this.XmlWriter2.WriteElement<SPEventReceiverType>("Type", spEventReceiver.Type);
                        // Read through the wrapper property, which depends on the assignment at
                        // the top of this try block.
                        this.XmlWriter2.WriteElement<string>("Url", this.Url);
                    }
                    catch (Exception ex)
                    {
                        this.SendProgress(new string[] { "EventRecievers", ex.Message });
                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Collecting EventReceiver data", new string[] { ex.Message });
                    }
                    finally
                    {
                        this.XmlWriter2.WriteEndElement();
                        count++;
                    }

                }
            }
            catch (Exception ex)
            {
                this.SendProgress(new string[] { "EventRecievers", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Enumarating EventReceivers", new string[] { ex.Message });
            }
            finally
            {
                // Closes EventReceivers even when enumeration fails.
                this.XmlWriter2.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Function to collect the List Columns Data.
        /// </summary>
        private void OnCollect(FieldWriter dataCollecterCategory, SPField field)
        {
            // Passes one field and the shared writer to FieldWriter. Any failure is reported as
            // ListFields and logged, so the caller's loop continues with the next field.
            try
            {
                dataCollecterCategory.WriteListFieldInfoIntoDB(field, this.XmlWriter2);
            }
            catch (Exception ex)
            {
                this.SendProgress(new string[] { "ListFields", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "ListColumns", new string[] { ex.Message });
            }
        }

        /// <summary>
        /// Function to collect the Content Types.
        /// </summary>
        /// <returns>True if the process succeeds, False otherwise.</returns>
        private bool OnCollect(SPContentTypeCollection spContentTypeCollection,bool IsContentTypeReport)
        {
            // Writes a ContentTypes element with one record per content type on the list. Field
            // titles are added only when IsContentTypeReport is true. Progress and error handling
            // follow the other collection overloads, and the method always returns true.
            try
            {
                this.XmlWriter2.WriteStartElement("ContentTypes");
                int count = 0;
                int remainingCount = 0;
                string refNames;
                foreach (SPContentType contentType in spContentTypeCollection)
                {
                    // Computed before the record is written. With 5 content types the first
                    // iteration reports remaining 5.
                    remainingCount = spContentTypeCollection.Count - count;
                    if (this.jobData.ScanLevel == "List")
                    {
                        if (this.jobData.IsSingleThreaded)
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting " + count + " of " + spContentTypeCollection.Count + " Content Types", Convert.ToUInt64(spContentTypeCollection.Count), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 32, Convert.ToInt32(this.jobData.JobID), "List Content Types");
                            this.SendProcessStatus(_processRecord);
                        }
                        else
                        {
                            _processRecord = new d.ProgressStatus(this.jobData.IsSingleThreaded, this.jobData.SiteCollectionUrl, "Collecting " + count + " of " + spContentTypeCollection.Count + " Content Types", Convert.ToUInt64(spContentTypeCollection.Count), Convert.ToUInt64(count), Convert.ToUInt64(remainingCount), listStartTime, 32, Convert.ToInt32(this.jobData.JobID), "List Content Types");
                            SendProcessStatus(_processRecord);
                        }
                    }
                    try
                    {
                        // Set first so that the JSLink element written further down comes from
                        // this content type.
                        this.spContentType = contentType;
                        this.XmlWriter2.WriteStartElement("ContentType");
                        // The flag is stored as text, so the output records which of the two
                        // content type options produced it.
                        this.XmlWriter2.WriteElement<string>("IsContentTypeReport", IsContentTypeReport.ToString());
                        this.XmlWriter2.WriteElement<string>("Description", contentType.Description);
                        this.XmlWriter2.WriteElement<string>("DescriptionResource", contentType.DescriptionResource.Name);
                        this.XmlWriter2.WriteElement<string>("DisplayFormTemplateName", contentType.DisplayFormTemplateName);
                        this.XmlWriter2.WriteElement<string>("DisplayFormUrl", contentType.DisplayFormUrl);
                        this.XmlWriter2.WriteElement<string>("DocumentTemplate", contentType.DocumentTemplate);
                        this.XmlWriter2.WriteElement<string>("DocumentTemplateUrl", contentType.DocumentTemplateUrl);
                        this.XmlWriter2.WriteElement<string>("EditFormTemplateName", contentType.EditFormTemplateName);
                        this.XmlWriter2.WriteElement<string>("EditFormUrl", contentType.EditFormUrl);
                        this.XmlWriter2.WriteElement<int>("EventReceivers", contentType.EventReceivers == null ? 0 : contentType.EventReceivers.Count);
                        this.XmlWriter2.WriteElement<string>("FeatureId", contentType.FeatureId.ToString());
                        this.XmlWriter2.WriteElement<int>("FieldLinksCount", contentType.FieldLinks == null ? 0 : contentType.FieldLinks.Count);
                        refNames = string.Empty;
                        // Field titles are joined with a trailing comma that is kept. A content
                        // type with Title and Name fields gives "Title,Name,".
                        if (IsContentTypeReport)
                        {
                            foreach (SPField fld in contentType.Fields)
                            {
                                refNames = refNames + fld.Title + ",";
                            }
                            this.XmlWriter2.WriteElement<string>("ColumnReferences", refNames);
                        }
                        this.XmlWriter2.WriteElement<string>("Group", contentType.Group);
                        this.XmlWriter2.WriteElement<bool>("Hidden", contentType.Hidden);
                        this.XmlWriter2.WriteElement<string>("Id", contentType.Id.ToString());
                        this.XmlWriter2.WriteElement<string>("JSLink", this.JSLink);
                        this.XmlWriter2.WriteElement<string>("MobileDisplayFormUrl", contentType.MobileDisplayFormUrl);
                        this.XmlWriter2.WriteElement<string>("MobileEditFormUrl", contentType.MobileEditFormUrl);
                        this.XmlWriter2.WriteElement<string>("MobileNewFormUrl", contentType.MobileNewFormUrl);
                        this.XmlWriter2.WriteElement<string>("Name", contentType.Name);
                        this.XmlWriter2.WriteElement<string>("NameResource", contentType.NameResource.Name);
                        this.XmlWriter2.WriteElement<string>("NewDocumentControl", contentType.NewDocumentControl);
                        this.XmlWriter2.WriteElement<string>("NewFormTemplateName", contentType.NewFormTemplateName);
                        this.XmlWriter2.WriteElement<string>("NewFormUrl", contentType.NewFormUrl);
                        // Parent, ParentWeb, DescriptionResource and NameResource are dereferenced
                        // without null checks. A null one throws, and the rest of this record is
                        // skipped.
                        this.XmlWriter2.WriteElement<string>("Parent", contentType.Parent.Name);
                        this.XmlWriter2.WriteElement<string>("ParentWeb", contentType.ParentWeb.Url);
                        this.XmlWriter2.WriteElement<bool>("ReadOnly", contentType.ReadOnly);
                        this.XmlWriter2.WriteElement<bool>("RequireClientRenderingOnNew", contentType.RequireClientRenderingOnNew);
                        this.XmlWriter2.WriteElement<string>("ResourceFolder", contentType.ResourceFolder.ToString());
                        this.XmlWriter2.WriteElement<string>("Scope", contentType.Scope);
                        this.XmlWriter2.WriteElement<bool>("Sealed", contentType.Sealed);
                        this.XmlWriter2.WriteElement<int>("Version", contentType.Version);
                        this.XmlWriter2.WriteElement<int>("WorkflowAssociationsCount", contentType.WorkflowAssociations == null ? 0 : contentType.WorkflowAssociations.Count);
                    }
                    catch (Exception ex)
                    {
                        this.SendProgress(new string[] { "ListContentType", ex.Message });
                        ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Collecting ContentType data", new string[] { ex.Message });
                    }
                    finally
                    {
                        // Closes ContentType and advances count even after a failure, so progress
                        // and nesting stay in step.
                        this.XmlWriter2.WriteEndElement();
                        count++;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("ListDataCollector", "Enumarating ContentType data", new string[] { ex.Message });
            }
            finally
            {
                // Closes ContentTypes on every path.
                this.XmlWriter2.WriteEndElement();
            }
            return true;
        }
    }
}
