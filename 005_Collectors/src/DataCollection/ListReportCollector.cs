/*
 * Builds one XML report of a single SharePoint list for a report request. OnCollect() finds the
 * requesting user by ID and reopens the site collection under that user's token. It then writes a
 * Data element with job and location values and a List element. A fixed sequence of section
 * writers fills List, each turned on by names in enabledNodes, where "Full" turns on all of them.
 * The writers share MessageWriter, CurrentSPList, site and web, so they only work while
 * OnCollect() holds these open. Most failures are logged and swallowed per item or per section.
 */
namespace DataCollection {
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.ServiceProcess;
    using System.Text;
    using System.Web;
    using System.Windows.Forms;
    using Microsoft.SharePoint;
    using Microsoft.SharePoint.Administration;
    using Microsoft.SharePoint.Workflow;
    using Microsoft.SharePoint.WebPartPages;
    using System.Web.UI.WebControls.WebParts;
    using System.Xml;
    using System.Linq;
    using Microsoft.SharePoint.Utilities;

    using System.DirectoryServices;
    using System.Security.Principal;
    using AgentCore;
    using Progress;

    /// <summary>
    /// Collects the list level data of a SharePoint list for the reports.
    /// </summary>
    internal class ListReportCollector : DataCollectorBase {
        /// <summary>
        /// Holds the progress job built most recently by a section writer. Each new SiteJob
        /// replaces it just before it goes to SendProcessStatus, so the field only keeps the latest
        /// progress snapshot.
        /// </summary>
        private SiteJob iQueAndWork;
        /// <summary>
        /// The list being reported. OnCollect() sets it from the request's list ID,
        /// OnCollect(SPList) sets it again to its argument, and OnCollect() clears it in its
        /// finally block. AllRolesForCurrentUser and the permission writers read it, so they can
        /// only run while it is set.
        /// </summary>
        private SPList CurrentSPList;
        /// <summary>
        /// Passed as the start-time argument of every SiteJob this collector builds, for every
        /// section that reports progress.
        /// </summary>
        private string listStartTime;
        /// <summary>
        /// The report request that drives the run. It supplies the site, web and list identifiers,
        /// the user ID, job ID and report name, and the enabledNodes section names. It also carries
        /// the run type and IsSource flag passed to progress jobs, and the AD server used to expand
        /// domain groups.
        /// </summary>
        private ReportRequestManager listDataCollectorConstructor;
        /// <summary>
        /// Site collection opened under the requesting user's token in OnCollect(). The web part
        /// writer and the Data header read it, and the finally block of OnCollect() disposes it.
        /// </summary>
        private SPSite site = null;
        /// <summary>
        /// Web opened from the request's web URL. Permission rows take its URL and title, the web
        /// part writer resolves page URLs through it, and workflow authors are looked up in its
        /// AllUsers.
        /// </summary>
        private SPWeb web = null;
        /// <summary>
        /// The requesting user, found by numeric ID. Only its UserToken is needed, to reopen the
        /// site collection with that user's rights.
        /// </summary>
        private SPUser user = null;

        /// <summary>
        /// Set to each content type in turn while OnCollect(SPContentTypeCollection) writes it.
        /// </summary>
        SPContentType CurrentContentType = null;

        /// <summary>
        /// Set to each event receiver in turn while OnCollect(SPEventReceiverDefinitionCollection)
        /// writes it.
        /// </summary>
        SPEventReceiverDefinition currentSPEventReceiverDefinition = null;
        /// <summary>
        /// Set to each workflow association in turn while
        /// OnCollect(SPWorkflowAssociationCollection) writes it.
        /// </summary>
        SPWorkflowAssociation currentSPWorkflow = null;

        /// <summary>
        /// Reads straight from CurrentSPList, so reading it while CurrentSPList is null throws a
        /// NullReferenceException. OnCollect(SPList) joins the names of these role definitions into
        /// its AllRolesForCurrentUser element.
        /// </summary>
        public SPRoleDefinitionBindingCollection AllRolesForCurrentUser {
            get { return CurrentSPList.AllRolesForCurrentUser; }
        }

        /// <summary>
        /// Always returns an empty string. OnCollect(SPList) writes it as EntityTypeName, so that
        /// element is present but empty for every list.
        /// </summary>
        public string EntityTypeName {
            get { return ""; }
        }

        /// <summary>
        /// Always false. OnCollect(SPList) writes it as the FetchPropertyBagForListView element.
        /// </summary>
        public bool FetchPropertyBagForListView {
            get { return false; }
        }

        /// <summary>
        /// Always an empty string. OnCollect(SPList) writes it as the ListItemEntityTypeFullName
        /// element.
        /// </summary>
        public string ListItemEntityTypeFullName {
            get { return ""; }
        }

        /// <summary>
        /// Always false. OnCollect(SPList) writes it as the NeedUpdateSiteClientTag element.
        /// </summary>
        public bool NeedUpdateSiteClientTag {
            get { return false; }
        }

        /// <summary>
        /// Always false. OnCollect(SPList) writes it as the ReadOnlyUI element.
        /// </summary>
        public bool ReadOnlyUI {
            get { return false; }
        }

        /// <summary>
        /// Always false. OnCollect(SPList) writes it under the element name IsRestrictUserUpdates.
        /// </summary>
        public bool RestrictUserUpdates {
            get { return false; }
        }

        /// <summary>
        /// Always an empty string. The event receiver writer puts this value, not the receiver's
        /// own URL, into each Url element.
        /// </summary>
        public string Url {
            get { return ""; }
        }

        /// <summary>
        /// Always an empty string. The content type writer puts it into each JSLink element.
        /// </summary>
        public string JSLink {
            get { return ""; }
        }

        public string NonHostHeaderUrl {
            get { return ""; }
        }

        /// <summary>
        /// Initializes the List Data Collector class by calling the base constructor with the collector name.
        /// </summary>
        internal ListReportCollector(ReportRequestManager listDataCollectorConstructor)
            : base("ListDataCollector", listDataCollectorConstructor) {
            // Kept in a field so that OnCollect and every section writer can read the request
            // after construction. The base class gets the same request together with the collector
            // name.
            this.listDataCollectorConstructor = listDataCollectorConstructor;
        }

        /// <summary>
        /// Entry point of the collection. It opens the site, web and list, writes the Data header,
        /// runs each enabled section into the List element, and releases everything in finally. The
        /// return value is the result of the last section that ran.
        /// </summary>
        protected override bool OnCollect() {
            bool blnSuccess = false;
            try {
                // This first open of the site collection runs without a user token and only serves
                // to find the requesting user by numeric ID. SPUserId goes through
                // Convert.ToInt32, so a non-numeric ID throws and ends up in the catch below.
                using (SPSite siteForSysAcc = new SPSite(listDataCollectorConstructor.SPSiteURL)) {
                    site = siteForSysAcc;
                    using (SPWeb webForSysAcc = siteForSysAcc.OpenWeb()) {
                        // GetByID throws when no user has that ID. The method then stops before
                        // any XML is written, and the error is logged.
                        user = webForSysAcc.AllUsers.GetByID(Convert.ToInt32(listDataCollectorConstructor.SPUserId));
                    }
                }
                // Reopening with the user's UserToken means every later read reflects that user's
                // permissions rather than the process account. This covers AllRolesForCurrentUser
                // and the items that the web part query returns.
                site = new SPSite(listDataCollectorConstructor.SPSiteURL, user.UserToken);
                // The web is opened by the request's web URL, and the list is then found by its ID
                // in that web's Lists collection. An unknown ID throws before the Data element is
                // started.
                web = site.OpenWeb(listDataCollectorConstructor.SPWebURL);
                CurrentSPList = web.Lists[listDataCollectorConstructor.SPListID];
                // Data holds the context values written next, followed by the List element that
                // wraps every section. Only List is closed explicitly, after the last section.
                MessageWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "Scope", "List");
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ReportName", listDataCollectorConstructor.reportName);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "JID", listDataCollectorConstructor.jobID);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "SiteCollectionUrl", site.Url);
                XmlWriterExtensions.WriteElement<Guid>(MessageWriter, "SiteCollectionID", site.ID);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "SiteUrl", web.Url);
                MessageWriter.WriteStartElement("List");
                // Sections run in a fixed order, and "Full" turns on all of them. Each section
                // that runs overwrites blnSuccess, so with no section enabled the method returns
                // false. An exception that escapes a section skips all later ones, and the method
                // returns whatever the last completed section set.
                if (listDataCollectorConstructor.enabledNodes.Contains("Full") || listDataCollectorConstructor.enabledNodes.Contains("Lists") || listDataCollectorConstructor.enabledNodes.Contains("AllLists") || listDataCollectorConstructor.enabledNodes.Contains("Lists and Libraries")) {
                    // The general list properties are written directly as children of List, with
                    // no wrapping element of their own.
                    blnSuccess = OnCollect(CurrentSPList);
                }

                // Either name turns on the ContentTypes section. "Full" or
                // "ContentsTypesAvailableInList" also asks for the ColumnReferences value, while
                // "List Content Types" alone writes the content types without it.
                if (listDataCollectorConstructor.enabledNodes.Contains("Full") || listDataCollectorConstructor.enabledNodes.Contains("List Content Types") || listDataCollectorConstructor.enabledNodes.Contains("ContentsTypesAvailableInList")) {
                    SPContentTypeCollection listContentTypes = CurrentSPList.ContentTypes;
                    if (listDataCollectorConstructor.enabledNodes.Contains("Full") || listDataCollectorConstructor.enabledNodes.Contains("ContentsTypesAvailableInList")) {
                        blnSuccess = OnCollect(listContentTypes, true);
                    }
                    else {
                        blnSuccess = OnCollect(listContentTypes, false);
                    }
                }

                // Event receivers are written into their own EventReceivers element. That writer
                // returns true on every path.
                if (listDataCollectorConstructor.enabledNodes.Contains("Full") || listDataCollectorConstructor.enabledNodes.Contains("Event Receivers")) {
                    SPEventReceiverDefinitionCollection eventReceivers = CurrentSPList.EventReceivers;
                    blnSuccess = OnCollect(eventReceivers);
                }

                // Each field goes through OnCollect(FieldCollector, SPField), which catches errors
                // per field. A failing field is logged and the loop moves on, and the section
                // counts as successful once the loop ends. An exception while enumerating the
                // Fields collection itself is not caught here and reaches the outer catch.
                if (listDataCollectorConstructor.enabledNodes.Contains("Full") || listDataCollectorConstructor.enabledNodes.Contains("List Fields") || listDataCollectorConstructor.enabledNodes.Contains("ListColumnsInAllSite")) {
                    MessageWriter.WriteStartElement("Fields");
                    FieldCollector listFields = new FieldCollector();
                    int fieldCount = 0;
                    foreach (SPField field in CurrentSPList.Fields) {
                        int totalFields = CurrentSPList.Fields.Count;
                        OnCollect(listFields, field);
                        fieldCount++;
                    }
                    MessageWriter.WriteEndElement();
                    blnSuccess = true;
                }

                // The writers for forms, custom actions, views and workflows return true on every
                // path, and blnSuccess is set to true again right after each call.
                if (listDataCollectorConstructor.enabledNodes.Contains("Full") || listDataCollectorConstructor.enabledNodes.Contains("Forms")) {
                    SPFormCollection forms = CurrentSPList.Forms;
                    blnSuccess = OnCollect(forms);
                    blnSuccess = true;
                }
                if (listDataCollectorConstructor.enabledNodes.Contains("Full") || listDataCollectorConstructor.enabledNodes.Contains("User Custom Action")) {
                    SPUserCustomActionCollection userCustomActions = CurrentSPList.UserCustomActions;
                    blnSuccess = OnCollect(userCustomActions);
                    blnSuccess = true;
                }
                if (listDataCollectorConstructor.enabledNodes.Contains("Full") || listDataCollectorConstructor.enabledNodes.Contains("Views")) {
                    SPViewCollection views = CurrentSPList.Views;
                    blnSuccess = OnCollect(views);
                    blnSuccess = true;
                }
                if (listDataCollectorConstructor.enabledNodes.Contains("Full") || listDataCollectorConstructor.enabledNodes.Contains("Workflow Association")) {
                    SPWorkflowAssociationCollection workflows = CurrentSPList.WorkflowAssociations;
                    blnSuccess = OnCollect(workflows);
                    blnSuccess = true;
                }
                // Permissions compare the groups and site users of the list's parent web against
                // the list's own role assignments.
                if (listDataCollectorConstructor.enabledNodes.Contains("Full") || listDataCollectorConstructor.enabledNodes.Contains("List Permissions")) {
                    SPGroupCollection groups = CurrentSPList.ParentWeb.Groups;
                    SPUserCollection users = CurrentSPList.ParentWeb.SiteUsers;

                    // OnCollectListPermission returns false only when it caught an exception.
                    blnSuccess = OnCollectListPermission(groups, users);
                }

                // Web parts are written as ListWebPart elements directly inside List, one per web
                // part found on an .aspx page stored in the list.
                if (listDataCollectorConstructor.enabledNodes.Contains("Full") || listDataCollectorConstructor.enabledNodes.Contains("Web Parts")) {
                    blnSuccess = OnCollect(CurrentSPList, site, web);
                }

                // Writes one ListPermissionLevels element per role assignment, each listing the
                // permission levels bound by that assignment.
                if (listDataCollectorConstructor.enabledNodes.Contains("Full") || listDataCollectorConstructor.enabledNodes.Contains("List Permission Levels")) {
                    SPRoleAssignmentCollection listPermissionLevels = CurrentSPList.RoleAssignments;
                    blnSuccess = OnCollect(listPermissionLevels);
                }

                // Closes the List element. Data is left open here and is handled when the writer
                // is closed in finally.
                MessageWriter.WriteEndElement();
            }
            catch (System.Exception ex) {
                // Any exception not handled inside a section lands here, including failures to
                // open the site, web or list or to find the user. It is logged under "List" and to
                // the error log, and blnSuccess keeps its last value.
                LogStatus(new string[] { "List", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally {

                // The finally block runs on every path. The site and web opened above are
                // released, and the writer is flushed and closed even after a failure.
                if (null != site) {
                    site.Dispose();
                }

                if (null != web) {
                    web.Dispose();
                }
                // Clearing CurrentSPList makes any later read of AllRolesForCurrentUser, or of the
                // permission writers, fail until a new collection sets it again.
                CurrentSPList = null;
                this.MessageWriter.Flush();
                this.MessageWriter.Close();
                // Rewinding the message stream lets whoever reads it after this method returns
                // start from the beginning of the finished XML.
                this.Streams.MessageStream.Position = 0;
            }
            return blnSuccess;
        }
        #region AllSiteReport
        /// <summary>
        /// Colleting the List Permisision
        /// </summary>
        public bool CollectPermission(SPGroupCollection groups, SPUserCollection users) {
            bool blnSuccess = false;
            SPRoleDefinitionBindingCollection roleCollection = new SPRoleDefinitionBindingCollection();
            SPRoleDefinition roleDefinition = new SPRoleDefinition();
            // Every group row gets this account type. User rows get theirs from GetAccountType
            // instead.
            String GroupType = "SharePoint Group";
            int webcount = 0;
            int groupcount = 0;
            int groupcount1 = 0;
            // groupcount grows by groups.Count on every outer pass, and webcount counts rows
            // written. With 3 groups the totals sent are 3, 6 and 9. groupcount1 is that total
            // minus the rows written so far, so on the second group after one match it is 6 - 1 =
            // 5.
            foreach (SPGroup group in groups) {
                SPGroup spgroup = group;

                // The role assignments are read again from the list for every group, and each
                // assignment is compared with each group. The work therefore grows with the number
                // of groups times the number of assignments.
                SPRoleAssignmentCollection roleAsgnCollection = CurrentSPList.RoleAssignments;
                groupcount = groups.Count + groupcount;
                groupcount1 = groupcount - webcount;
                foreach (SPRoleAssignment roleAssignment in roleAsgnCollection) {

                    // Progress is sent only when the run type is "List", once for each role
                    // assignment compared. Both branches build the same SiteJob and pass the
                    // IsSource flag through.
                    if (listDataCollectorConstructor.type == "List") {
                        if (listDataCollectorConstructor.IsSource) {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource, listDataCollectorConstructor.SPSiteURL,
                                        "Collecting group " + webcount + " of " + groupcount + " List Permissions",
                                        (UInt64)groupcount,
                                        (UInt64)webcount,
                                        (UInt64)groupcount1,
                                        listStartTime, 27, Convert.ToInt32(listDataCollectorConstructor.jobID), "List Permissions");
                            SendProcessStatus(iQueAndWork);
                        }
                        else {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource, listDataCollectorConstructor.SPSiteURL,
                                        "Collecting group " + webcount + " of " + groupcount + " List Permissions",
                                        (UInt64)groupcount,
                                        (UInt64)webcount,
                                        (UInt64)groupcount1,
                                        listStartTime, 27, Convert.ToInt32(listDataCollectorConstructor.jobID), "List Permissions");
                            SendProcessStatus(iQueAndWork);
                        }
                    }
                    // Groups are matched by display name, not by ID, against the member of the
                    // assignment.
                    if (spgroup.Name == roleAssignment.Member.Name) {
                        SPRoleDefinitionBindingCollection bindings = roleAssignment.RoleDefinitionBindings;
                        string perLevelsCombined = string.Empty;
                        // Each level name is followed by a comma, and the last comma is cut off
                        // below. Bindings Read and Contribute give "Read,Contribute".
                        foreach (SPRoleDefinition role in bindings) {
                            perLevelsCombined = perLevelsCombined + role.Name + ",";
                        }
                        perLevelsCombined = perLevelsCombined.Substring(0, perLevelsCombined.Length - 1);
                        MessageWriter.WriteStartElement("ListPermission");
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "WebURL", web.Url);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "WebTitle", web.Title);
                        // Every row gets Type "Unique" and an empty UniqueAncestor, whether or not
                        // the list has its own role assignments.
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Type", "Unique");
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "UniqueAncestor", "");

                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", perLevelsCombined);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "AccountType", GroupType);
                        MessageWriter.WriteStartElement("Group");
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", spgroup.Name);
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "ID", spgroup.ID);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Description", spgroup.Description);
                        XmlWriterExtensions.WriteElement<SPMember>(MessageWriter, "Owner", spgroup.Owner);
                        MessageWriter.WriteEndElement();
                        MessageWriter.WriteEndElement();
                        // webcount feeds the progress position and the remaining count, so it only
                        // moves when a row has actually been written.
                        webcount = webcount + 1;
                    }
                }
            }
            // The counters restart for the user pass, which works the same way with users.Count as
            // the step per outer pass.
            webcount = 0;
            groupcount = 0;
            groupcount1 = 0;
            String AccountType = "";
            List<string> memberCollection = new List<string>();
            foreach (SPUser user in users) {

                // The list is cleared before each user because GetAccountType appends AD group
                // members to it. This method writes only the returned account type, not the
                // members.
                memberCollection.Clear();
                AccountType = GetAccountType(user, memberCollection);
                SPRoleAssignmentCollection roleAsgnCollection = CurrentSPList.RoleAssignments;
                // As in the group pass, users.Count is added once per user. With 4 users the
                // totals run 4, 8, 12, 16.
                groupcount = users.Count + groupcount;
                groupcount1 = groupcount - webcount;
                foreach (SPRoleAssignment roleAssignment in roleAsgnCollection) {

                    if (listDataCollectorConstructor.type == "List") {
                        if (listDataCollectorConstructor.IsSource) {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource, listDataCollectorConstructor.SPSiteURL,
                                        "Collecting user " + webcount + " of " + groupcount + " List Permissions",
                                        (UInt64)groupcount,
                                        (UInt64)webcount,
                                        (UInt64)groupcount1,
                                        listStartTime, 27, Convert.ToInt32(listDataCollectorConstructor.jobID), "List Permissions");
                            SendProcessStatus(iQueAndWork);
                        }
                        else {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource, listDataCollectorConstructor.SPSiteURL,
                                        "Collecting user " + webcount + " of " + groupcount + " List Permissions",
                                        (UInt64)groupcount,
                                        (UInt64)webcount,
                                        (UInt64)groupcount1,
                                        listStartTime, 27, Convert.ToInt32(listDataCollectorConstructor.jobID), "List Permissions");
                            SendProcessStatus(iQueAndWork);
                        }
                    }
                    // Users are matched by ID against the assignment member. A domain group that
                    // appears as an SPUser matches here too, and is written with the account type
                    // "AD group".
                    if (user.ID == roleAssignment.Member.ID) {
                        SPRoleDefinitionBindingCollection bindings = roleAssignment.RoleDefinitionBindings;
                        string perLevelsCombined = string.Empty;
                        foreach (SPRoleDefinition role in bindings) {
                            perLevelsCombined = perLevelsCombined + role.Name + ",";
                        }
                        perLevelsCombined = perLevelsCombined.Substring(0, perLevelsCombined.Length - 1);
                        MessageWriter.WriteStartElement("ListPermission");
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "WebURL", web.Url);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "WebTitle", web.Title);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Type", "Unique");

                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "UniqueAncestor", "");

                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", perLevelsCombined);
                        // AccountType is "User" or "AD group", or an empty string when
                        // GetAccountType failed before setting it.
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "AccountType", AccountType);
                        MessageWriter.WriteStartElement("User");
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", user.Name);
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "ID", user.ID);

                        MessageWriter.WriteEndElement();
                        MessageWriter.WriteEndElement();
                        webcount = webcount + 1;
                    }
                }
            }
            return blnSuccess;
        }
        /// <summary>
        /// To collect the List permission.
        /// </summary>
        public bool OnCollectListPermission(SPGroupCollection groups, SPUserCollection users) {
            bool blnSuccess = false;
            try {
                MessageWriter.WriteStartElement("ListPermissions");
                if (CurrentSPList.HasUniqueRoleAssignments) {
                    blnSuccess = CollectPermission(groups, users);
                }
                else {
                    blnSuccess = CollectPermission(groups, users);
                }

                blnSuccess = true;
            }
            catch (System.Exception ex) {
                LogStatus(new string[] { "ListPermissions", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().Log("WebdataCollector", "OnCollect Site Permission", new string[] { ex.Message });
            }
            finally {
                // Closing in finally keeps the List element that contains ListPermissions
                // correctly nested for the sections that follow.
                this.MessageWriter.WriteEndElement();
            }
            return blnSuccess;
        }

        /// <summary>
        /// To collect the List Permission Level.
        /// </summary>
        public bool OnCollect(SPRoleAssignmentCollection spRoleAssignmentCollection) {
            bool blnSuccess = false;
            SPRoleDefinitionBindingCollection roleCollection = new SPRoleDefinitionBindingCollection();
            SPRoleDefinition roleDefinition = new SPRoleDefinition();

            Int32 permission = 0;
            Int32 iRecCount = 0;
            Int32 itemcount3 = 0;
            foreach (SPRoleAssignment SPRA in spRoleAssignmentCollection) {
                SPRoleDefinitionBindingCollection roleBindingCollection = SPRA.RoleDefinitionBindings;
                iRecCount = iRecCount + SPRA.RoleDefinitionBindings.Count;

                // A new ListPermissionLevels element is opened for each assignment rather than
                // once for the whole collection.
                MessageWriter.WriteStartElement("ListPermissionLevels");

                foreach (SPRoleDefinition roleBinding in roleBindingCollection) {
                    itemcount3 = iRecCount - permission;
                    if (listDataCollectorConstructor.type == "List") {
                        if (listDataCollectorConstructor.IsSource) {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource, listDataCollectorConstructor.SPSiteURL,
                                                "Collecting" + permission + "of " + iRecCount + "permission levels",
                                                (UInt64)iRecCount,
                                                (UInt64)permission,
                                                (UInt64)itemcount3,
                                                listStartTime, 37, Convert.ToInt32(listDataCollectorConstructor.jobID), "permission levels");
                            SendProcessStatus(iQueAndWork);
                        }
                        else {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource, listDataCollectorConstructor.SPSiteURL,
                                                "Collecting" + permission + "of " + iRecCount + "permission levels",
                                                (UInt64)iRecCount,
                                                (UInt64)permission,
                                                (UInt64)itemcount3,
                                                listStartTime, 37, Convert.ToInt32(listDataCollectorConstructor.jobID), "permission levels");
                            SendProcessStatus(iQueAndWork);
                        }
                    }

                    // The per-level try keeps going after a failing property. That Level element
                    // ends early but is still closed, and the counter still advances in finally.
                    try {
                        MessageWriter.WriteStartElement("Level");
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "Id", roleBinding.Id);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", roleBinding.Name);
                        XmlWriterExtensions.WriteElement<SPBasePermissions>(MessageWriter, "BasePermissions", roleBinding.BasePermissions);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Description", roleBinding.Description);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Hidden", roleBinding.Hidden);
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "Order", roleBinding.Order);
                        XmlWriterExtensions.WriteElement<SPRoleType>(MessageWriter, "Type", roleBinding.Type);
                    }
                    catch (System.Exception ex) {
                        LogStatus(new string[] { "ListPermissionLevels", ex.Message });
                        ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Collecting permission levels", new string[] { ex.Message });
                    }
                    finally {
                        MessageWriter.WriteEndElement();
                        permission += 1;
                    }

                }

                MessageWriter.WriteEndElement();
                // Success is set once any assignment has been written, so a list with no role
                // assignments returns false.
                blnSuccess = true;
            }
            return blnSuccess;
        }

        /// <summary>
        /// Writes a RoleDefinitions element with one RoleDefinition per bound permission level for
        /// each group and user that holds a role assignment on the current list, matched by ID. A
        /// group with users gives one entry per user per level, each naming that user as Member. An
        /// empty group gives one entry per level with an empty Member.
        /// </summary>
        private bool OnCollect(SPGroupCollection groups, SPUserCollection users) {
            bool blnSuccess = false;
            SPRoleDefinitionBindingCollection roleCollection = new SPRoleDefinitionBindingCollection();
            SPRoleDefinition roleDefinition = new SPRoleDefinition();
            String GroupType = "SharePoint group";

            try {

                MessageWriter.WriteStartElement("RoleDefinitions");

                foreach (SPGroup spanGroup in groups) {
                    SPUserCollection spUserCollectionInGroup = spanGroup.Users;

                    // A group whose Users collection is null or empty takes the else branch, so
                    // its own assignment is still written, with no member user.
                    if ((null != spUserCollectionInGroup) && (spUserCollectionInGroup.Count > 0)) {
                        foreach (SPUser spUserInGroup in spUserCollectionInGroup) {
                            foreach (SPRoleAssignment spRoleAssignment in CurrentSPList.RoleAssignments) {
                                if (spanGroup.ID == (spRoleAssignment.Member as SPMember).ID) {
                                    foreach (SPRoleDefinition roleBinding in spRoleAssignment.RoleDefinitionBindings) {
                                        blnSuccess = OnCollect(roleBinding, spUserInGroup, spanGroup, true, "", "SharePoint Group");
                                    }
                                }
                            }
                        }
                    }
                    else {
                        foreach (SPRoleAssignment spRoleAssignment in CurrentSPList.RoleAssignments) {
                            if (spanGroup.ID == (spRoleAssignment.Member as SPMember).ID) {
                                foreach (SPRoleDefinition roleBinding in spRoleAssignment.RoleDefinitionBindings) {
                                    blnSuccess = OnCollect(roleBinding, null, spanGroup, true, "", "SharePoint Group");
                                }
                            }
                        }
                    }
                }
                // The same list is reused for each user and cleared first, because GetAccountType
                // appends to it.
                List<string> memberCollection = new List<string>();
                foreach (SPUser user in users) {
                    string AccountType;
                    memberCollection.Clear();
                    AccountType = GetAccountType(user, memberCollection);

                    // A user with no expanded AD members gets one entry per level with an empty
                    // Member. For an AD group whose members were found, the entries are repeated
                    // once per member name.
                    if (memberCollection.Count == 0) {
                        foreach (SPRoleAssignment spRoleAssignment in CurrentSPList.RoleAssignments) {
                            if (user.ID == (spRoleAssignment.Member as SPMember).ID) {
                                foreach (SPRoleDefinition roleBinding in spRoleAssignment.RoleDefinitionBindings) {
                                    blnSuccess = OnCollect(roleBinding, user, null, false, "", AccountType);
                                }
                            }


                        }
                    }
                    else {
                        foreach (string memberName in memberCollection) {
                            foreach (SPRoleAssignment spRoleAssignment in CurrentSPList.RoleAssignments) {
                                if (user.ID == (spRoleAssignment.Member as SPMember).ID) {
                                    foreach (SPRoleDefinition roleBinding in spRoleAssignment.RoleDefinitionBindings) {
                                        blnSuccess = OnCollect(roleBinding, user, null, false, memberName.ToString(), AccountType);
                                    }

                                }
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex) {
                // Any exception is logged under the web collector's names, and the finally block
                // still closes RoleDefinitions. blnSuccess keeps the result of the last entry
                // written.
                ErrorLogHost.ErrorLogger.GetInstance().Log("WebdataCollector", "OnCollect Site Permission", new string[] { ex.Message });
            }
            finally {
                this.MessageWriter.WriteEndElement();
            }

            return blnSuccess;

        }

        /// <summary>
        /// Returns "AD group" for a domain group entry and "User" otherwise. For an AD group it
        /// also appends the group's member names to outMemberCollection, but only when the request
        /// names an AD server. An exception is logged with the user's name and the value set so far
        /// is returned, so a failure during member lookup still returns "AD group".
        /// </summary>
        private string GetAccountType(SPUser user, List<string> outMemberCollection) {
            String AccountType = "";
            try {
                if (user.IsDomainGroup) {
                    AccountType = "AD group";
                    string adDomainName = "";
                    string adUsername = "";
                    // The user name and password stay empty. GetADGroupMembers builds its
                    // DirectoryEntry objects from a path alone, so it binds as the process
                    // identity.
                    string adPwd = "";
                    adDomainName = listDataCollectorConstructor.ADGroupServer;
                    // An empty ADGroupServer skips member expansion entirely, and the account type
                    // alone is returned.
                    if (!string.IsNullOrEmpty(adDomainName)) {
                        string sidValue = null;
                        XmlDocument xmlDoc = new XmlDocument();
                        xmlDoc.LoadXml(user.Xml);
                        if (xmlDoc == null) {
                            ErrorLogHost.ErrorLogger.GetInstance().Log("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", new string[] { });
                        }
                        else {
                            // The SID comes from the Sid attribute of the first node in the user's
                            // XML. When that value is empty, the code uses the second
                            // '|'-separated segment of the login name instead.
                            sidValue = xmlDoc.FirstChild.Attributes["Sid"].Value.ToString();
                            if (string.IsNullOrEmpty(sidValue)) {
                                sidValue = user.LoginName.Split(new char[] { '|' })[1];
                            }
                            // Members are added to the caller's list through the ref parameter.
                            // Nothing is added if the lookup fails.
                            GetADGroupMembers(adDomainName, adUsername, adPwd, user.Name, sidValue, ref outMemberCollection);
                        }
                        xmlDoc = null;
                    }
                }
                else {
                    AccountType = "User";
                }
            }

            catch (System.Exception sysEx) {
                ErrorLogHost.ErrorLogger.GetInstance().Log("SiteReportCategory", "GetAccountType()", new string[] { sysEx.Message + " - " + user.Name });
            }
            return AccountType;
        }

        /// <summary>
        /// Finds a group by SID in the global catalog and appends a name for each of its members to
        /// memberCollection. It binds to RootDSE to read the default naming context, then searches
        /// that context's subtree for the group, then binds to each member's distinguished name to
        /// read its name. Each stage logs its own failure message and carries on or returns, so the
        /// caller never sees an exception from here.
        /// </summary>
        public void GetADGroupMembers(string GCName, string userName, string password, string groupName, string sidValue, ref List<string> memberCollection) {
            DirectoryEntry root = null;
            DirectorySearcher searcher = null;
            string gcPath = "";
            string adPath = "";
            string[] itemToLoad = new string[] { "name", "objectsid", "member" };
            string filter = "";

            // The SID is escaped before it goes into the filter, so characters such as '(' or '*'
            // in the value cannot change the filter's structure.
            filter = "(&(ObjectClass=group)(objectSid=" + EscapeLdapFilterValue(sidValue) + "))";

            gcPath = "GC://" + GCName;
            if (!string.IsNullOrEmpty(GCName)) {
                gcPath += "/";
            }
            gcPath += "RootDSE";
            try {
                root = new DirectoryEntry(gcPath);
                try {
                    adPath = root.Properties["DefaultNamingContext"].Value.ToString();
                }
                catch (Exception ex) {
                    ErrorLogHost.ErrorLogger.GetInstance().Log("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in retrieving naming context", ex.Message, gcPath });
                }
                gcPath = "GC://" + GCName;
                if (!string.IsNullOrEmpty(adPath)) {
                    if (!string.IsNullOrEmpty(GCName)) {
                        gcPath += "/";
                    }
                    gcPath += adPath;
                }
                root = null;
                try {
                    root = new DirectoryEntry(gcPath);
                    try {
                        // The searcher loads only the name, objectsid and member attributes and
                        // searches the whole subtree under the naming context.
                        searcher = new DirectorySearcher(root, filter, itemToLoad, SearchScope.Subtree);
                        try {
                            SearchResultCollection results = searcher.FindAll();
                            if (results.Count >= 1) {
                                foreach (SearchResult result in results) {
                                    // A matching group with no values in member is logged as
                                    // having no members and adds nothing.
                                    if (result.Properties["member"].Count >= 1) {
                                        foreach (object memberObj in result.Properties["member"]) {
                                            string member = memberObj.ToString();
                                            try {
                                                root = null;
                                                gcPath = "LDAP://" + GCName;
                                                if (!string.IsNullOrEmpty(GCName)) {
                                                    gcPath += "/";
                                                }
                                                gcPath += member;
                                                root = new DirectoryEntry(gcPath);
                                                try {
                                                    member = root.Name;
                                                    // Keeps the text after the first "CN=". For a name
                                                    // of "CN=Sales Team" this gives "Sales Team".
                                                    member = member.Substring(member.IndexOf("CN=") + 3, member.Length - 3);

                                                    SecurityIdentifier memberSid = null;
                                                    Type type = typeof(NTAccount);
                                                    try {
                                                        // A name that parses as a SID string, as foreign
                                                        // security principals are named, is translated to a
                                                        // DOMAIN\name account when it is an account SID. Any
                                                        // other name makes the constructor throw, which is
                                                        // logged, and the name stays as read.
                                                        memberSid = new SecurityIdentifier(member);
                                                        if (memberSid.IsAccountSid()) {
                                                            member = memberSid.Translate(type).ToString();
                                                        }
                                                    }
                                                    catch (Exception ex) {
                                                        ErrorLogHost.ErrorLogger.GetInstance().Log("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in finding name of SID", ex.Message, member });
                                                    }
                                                    type = null;
                                                    memberSid = null;
                                                    root = null;
                                                }
                                                catch (Exception ex) {
                                                    ErrorLogHost.ErrorLogger.GetInstance().Log("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in find of Native Path  to retrieve member properties", ex.Message, gcPath });
                                                }
                                            }

                                            catch (Exception ex) {
                                                ErrorLogHost.ErrorLogger.GetInstance().Log("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in find of ads path to retrieve member properties", ex.Message, gcPath });
                                            }
                                            // The member is added even when a step above failed.
                                            // It then holds whatever value it had reached, which
                                            // may still be the full distinguished name.
                                            memberCollection.Add(member);
                                        }
                                    }
                                    else {
                                        ErrorLogHost.ErrorLogger.GetInstance().Log("WebDataCollector", "GetADGroupMembers()", new string[] { "No members found for the given group", groupName });
                                    }
                                }
                            }
                            else {
                                // No group with that SID was found, so only a log entry is made
                                // and the collection is left unchanged.
                                ErrorLogHost.ErrorLogger.GetInstance().Log("WebDataCollector", "GetADGroupMembers()", new string[] { "No matching group found, since search result is zero", groupName });
                            }
                            results.Dispose();
                            results = null;
                        }
                        catch (Exception ex) {
                            ErrorLogHost.ErrorLogger.GetInstance().Log("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in find of ads path to retrieve properties", ex.Message, gcPath });
                        }
                    }
                    catch (Exception ex) {
                        ErrorLogHost.ErrorLogger.GetInstance().Log("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in search of ads path to retrieve properties", ex.Message, gcPath });
                    }
                    searcher = null;
                }
                catch (Exception ex) {
                    ErrorLogHost.ErrorLogger.GetInstance().Log("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in binding to ads path to retrieve properties", ex.Message, gcPath });
                }
                root = null;
            }
            catch (Exception ex) {
                ErrorLogHost.ErrorLogger.GetInstance().Log("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in binding to ads path to retrieve naming context", ex.Message, gcPath });
            }
            root = null;
        }

        /// <summary>
        /// Escapes the characters that RFC 4515 treats as special in LDAP filter values, writing
        /// each as a backslash and two hex digits. "a(b)*" becomes "a\28b\29\2a". Null or empty
        /// input is returned unchanged.
        /// </summary>
        private static string EscapeLdapFilterValue(string value) {
            if (string.IsNullOrEmpty(value)) {
                return value;
            }
            StringBuilder escaped = new StringBuilder();
            foreach (char c in value) {
                switch (c) {
                    case '\\':
                        escaped.Append("\\5c");
                        break;
                    case '*':
                        escaped.Append("\\2a");
                        break;
                    case '(':
                        escaped.Append("\\28");
                        break;
                    case ')':
                        escaped.Append("\\29");
                        break;
                    case '\0':
                        escaped.Append("\\00");
                        break;
                    default:
                        escaped.Append(c);
                        break;
                }
            }
            return escaped.ToString();
        }

        #endregion

        /// <summary>
        /// Writes one RoleDefinition element with the permission level's properties and the account
        /// type. It then adds a Group child when isGroup is true, or a User child otherwise. For
        /// groups spUser may be null, and Member is then empty. For users spUser must not be null,
        /// since its properties are read directly. The element is closed in finally, and the method
        /// returns true on every path.
        /// </summary>
        private bool OnCollect(SPRoleDefinition roleBinding, SPUser spUser, SPGroup group,
            Boolean isGroup, string member, String accountType) {
            try {
                MessageWriter.WriteStartElement("RoleDefinition");

                XmlWriterExtensions.WriteElement<SPBasePermissions>(MessageWriter, "BasePermissions", roleBinding.BasePermissions);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "Description", roleBinding.Description);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Hidden", roleBinding.Hidden);
                XmlWriterExtensions.WriteElement<int>(MessageWriter, "Id", roleBinding.Id);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", roleBinding.Name);
                XmlWriterExtensions.WriteElement<int>(MessageWriter, "Order", roleBinding.Order);
                XmlWriterExtensions.WriteElement<SPWeb>(MessageWriter, "ParentWeb", roleBinding.ParentWeb);
                XmlWriterExtensions.WriteElement<SPRoleType>(MessageWriter, "Type", roleBinding.Type);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "Xml", roleBinding.Xml);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "AccountType", accountType);
                if (isGroup == true) {
                    MessageWriter.WriteStartElement("Group");
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", group.Name);
                    XmlWriterExtensions.WriteElement<int>(MessageWriter, "ID", group.ID);
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Description", group.Description);
                    XmlWriterExtensions.WriteElement<SPMember>(MessageWriter, "Owner", group.Owner);
                    // The group's Member holds the login name of the group user this entry was
                    // written for.
                    if (spUser != null) {
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Member", spUser.LoginName);
                    }
                    else {
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Member", "");
                    }
                    MessageWriter.WriteEndElement();
                }
                else {
                    MessageWriter.WriteStartElement("User");
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", spUser.Name);
                    XmlWriterExtensions.WriteElement<int>(MessageWriter, "ID", spUser.ID);
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "LoginName", spUser.LoginName);
                    // Member is the AD member name for an expanded domain group, or an empty
                    // string.
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Member", member);
                    MessageWriter.WriteEndElement();

                }
            }
            catch (System.Exception ex) {
                ErrorLogHost.ErrorLogger.GetInstance().Log("WebDataCollector", "Collecting SitePermission", new string[] { ex.Message });
            }
            finally {
                this.MessageWriter.WriteEndElement();
            }
            return (true);
        }

        /// <summary>
        /// Finds the .aspx pages stored as items of the list and writes one ListWebPart element for
        /// each shared web part on each page. Item URLs are collected first, then each page is
        /// opened through the web. Separate try blocks per page and per web part mean one failure
        /// only drops that page or part. The method returns true even when the query itself fails.
        /// </summary>
        private bool OnCollect(SPList list, SPSite site, SPWeb web) {
            try {
                SPQuery spQuery = new SPQuery();
                // CAML filter on the File Type field, whose internal name encodes the space as
                // _x0020_. It keeps items whose file type is aspx.
                spQuery.Query = "<Where><Eq>"
                                                            + "<FieldRef Name='File_x0020_Type'/>"
                                                            + "<Value Type='Text'>aspx</Value>"
                                                            + "</Eq></Where>";


                SPListItemCollection l1TemColl = list.GetItems(spQuery);
                List<string> lst1 = new List<string>();
                foreach (SPListItem spListItem in l1TemColl) {
                    lst1.Add(spListItem.Url);
                }


                // Pages are opened by the item URL relative to the web. A page that cannot be
                // opened or has no web part manager is logged, and the loop goes on to the next
                // page.
                for (Int32 i = 0; i < lst1.Count; i++) {
                    try {
                        SPFile file1 = web.GetFile(lst1[i]);
                        // Shared scope reads the web parts as all users see them, not a
                        // personalized copy. The using block disposes the manager after each page.
                        using (SPLimitedWebPartManager mgr = file1.GetLimitedWebPartManager(PersonalizationScope.Shared)) {
                            foreach (System.Web.UI.WebControls.WebParts.WebPart wp in mgr.WebParts) {
                                try {
                                    MessageWriter.WriteStartElement("ListWebPart");
                                    // An empty Title falls back to Subtitle as the web part name.
                                    if (wp.Title != "") {
                                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "WebPartName", wp.Title.ToString());
                                    }
                                    else {
                                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "WebPartName", wp.Subtitle);

                                    }
                                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "JobId", listDataCollectorConstructor.jobID);
                                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "SiteUrl", web.Url);

                                    string webpartType = "";
                                    // A type whose full name starts with "Microsoft", in any case,
                                    // counts as "Out of box". For example,
                                    // Microsoft.SharePoint.WebPartPages.XsltListViewWebPart is
                                    // "Out of box", and a type in any other namespace is "Custom".
                                    if (wp.GetType().FullName.ToString().ToUpper().StartsWith("MICROSOFT")) {
                                        webpartType = "Out of box";
                                    }
                                    else {
                                        webpartType = "Custom";
                                    }
                                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "WebPartType", webpartType);


                                    // The page's file values are repeated in every web part row
                                    // from that page.
                                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "CharSetName", file1.CharSetName);
                                    // Keeps the text after the last '#'. When there is none,
                                    // LastIndexOf returns -1 and the substring starts at 0,
                                    // keeping the whole string.
                                    string author = file1.Author.ToString();
                                    author = author.Substring(author.LastIndexOf("#") + 1);
                                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Author", author);

                                    // File times are converted from UTC to the web's regional time
                                    // zone before they are written.
                                    XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "TimeCreated", web.RegionalSettings.TimeZone.UTCToLocalTime(file1.TimeCreated));



                                    XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "TimeLastModified", web.RegionalSettings.TimeZone.UTCToLocalTime(file1.TimeLastModified));
                                    MessageWriter.WriteEndElement();

                                }
                                catch (Exception ex) {
                                    // A web part whose values fail is logged. Its ListWebPart
                                    // element may stay open, because the end call is inside the
                                    // try.
                                    ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Collecting List WebParts", new string[] { ex.Message });
                                }
                            }
                        }
                    }
                    catch (Exception ex) {
                        ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Collecting List WebParts", new string[] { ex.Message });
                    }
                }


            }
            catch (System.Exception ex) {
                LogStatus(new string[] { "ListWebParts", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Collecting WebPart data", new string[] { ex.Message });
            }
            return true;
        }

        /// <summary>
        /// Writes the list's general settings as flat children of the open List element. A few
        /// values come from this class's constant properties rather than the list, and
        /// ForceDefaultContentType is always empty. Several element names differ from the property
        /// they hold, such as ContentApprovalEnabled from EnableModeration. An exception stops the
        /// remaining elements, is logged with its stack trace, and the method still returns true.
        /// </summary>
        private bool OnCollect(SPList spList) {
            try {


                // Setting CurrentSPList here makes AllRolesForCurrentUser read this same list.
                CurrentSPList = spList;
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "JobId", listDataCollectorConstructor.jobID);
                XmlWriterExtensions.WriteElement<System.Guid>(MessageWriter, "ID", spList.ID);
                // A null alert template is written as an empty string, so the element is always
                // present. SmsAlertTemplate below does the same.
                if (spList.AlertTemplate != null) {
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "AlertTemplate", spList.AlertTemplate.DisplayName);
                }
                else {
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "AlertTemplate", "");
                }
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowContentTypes", spList.AllowContentTypes);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowDeletion", spList.AllowDeletion);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowEveryoneViewItems", spList.AllowEveryoneViewItems);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowMultiResponses", spList.AllowMultiResponses);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowRssFeeds", spList.AllowRssFeeds);
                // Role names are joined with the trailing comma kept. Roles Read and Edit give
                // "Read,Edit,".
                string roles = string.Empty;
                foreach (SPRoleDefinition role in AllRolesForCurrentUser) {
                    roles = roles + role.Name + ",";
                }
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "AllRolesForCurrentUser", roles);

                XmlWriterExtensions.WriteElement<SPUser>(MessageWriter, "Author", spList.Author);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "BaseType", spList.BaseType.ToString());
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "CanReceiveEmail", spList.CanReceiveEmail);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ContentTypesEnabled", spList.ContentTypesEnabled);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "DefaultDisplayFormUrl", spList.DefaultDisplayFormUrl);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "DefaultEditFormUrl", spList.DefaultEditFormUrl);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "DefaultItemOpenUseListSetting", spList.DefaultItemOpenUseListSetting);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "DefaultNewFormUrl", spList.DefaultNewFormUrl);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "DefaultViewUrl", spList.DefaultViewUrl);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "Direction", spList.Direction);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "DisableGridEditing", spList.DisableGridEditing);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "DraftVersionVisibility", spList.DraftVersionVisibility.ToString());
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "EmailAlias", spList.EmailAlias);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "EmailNotificationEnabled", spList.EnableAssignToEmail);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "EnableAttachments", spList.EnableAttachments);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ListDeployedWithDependentList", spList.EnableDeployWithDependentList);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "EnableFolderCreation", spList.EnableFolderCreation);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "EnableMinorVersions", spList.EnableMinorVersions);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ContentApprovalEnabled", spList.EnableModeration);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "EnablePeopleSelector", spList.EnablePeopleSelector);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "EnableResourceSelector", spList.EnableResourceSelector);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "EnableSchemaCaching", spList.EnableSchemaCaching);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "RSSSyndicationEnabled", spList.EnableSyndication);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "EnableThrottling", spList.EnableThrottling);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "VersioningEnabled", spList.EnableVersioning);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "EnforceDataValidation", spList.EnforceDataValidation);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "EntityTypeName", EntityTypeName);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ExcludeFromTemplate", spList.ExcludeFromTemplate);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "FetchPropertyBagForListView", FetchPropertyBagForListView);




                // A null Folders or Forms collection is written as a count of 0.
                XmlWriterExtensions.WriteElement<int>(MessageWriter, "FoldersCount", spList.Folders == null ? 0 : spList.Folders.Count);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ForceCheckout", spList.ForceCheckout);

                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ForceDefaultContentType", "");
                XmlWriterExtensions.WriteElement<int>(MessageWriter, "FormsCount", spList.Forms == null ? 0 : spList.Forms.Count);

                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "HasExternalDataSource", spList.HasExternalDataSource);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "HasUniqueRoleAssignments", spList.HasUniqueRoleAssignments);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Hidden", spList.Hidden);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ImageUrl", spList.ImageUrl);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsInformationRightsManagementEnabled", spList.IrmEnabled);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsInformationRightsManagementExpired", spList.IrmExpire);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsInformationRightsManagementRejectionEnabled", spList.IrmReject);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsApplicationList", spList.IsApplicationList);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsSiteAssetsLibrary", spList.IsSiteAssetsLibrary);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsThrottled", spList.IsThrottled);
                XmlWriterExtensions.WriteElement<int>(MessageWriter, "ItemCount", spList.ItemCount);
                XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "LastItemDeletedDate", spList.LastItemDeletedDate);
                XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "LastItemModifiedDate", spList.LastItemModifiedDate);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ListItemEntityTypeFullName", ListItemEntityTypeFullName);
                XmlWriterExtensions.WriteElement<int>(MessageWriter, "MajorVersionLimit", spList.MajorVersionLimit);
                XmlWriterExtensions.WriteElement<int>(MessageWriter, "MajorWithMinorVersionsLimit", spList.MajorWithMinorVersionsLimit);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "MobileDefaultDisplayFormUrl", spList.MobileDefaultDisplayFormUrl);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "MobileDefaultEditFormUrl", spList.MobileDefaultEditFormUrl);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "MobileDefaultNewFormUrl", spList.MobileDefaultNewFormUrl);
                XmlWriterExtensions.WriteElement<SPView>(MessageWriter, "MobileDefaultView", spList.MobileDefaultView);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "MobileDefaultViewUrl", spList.MobileDefaultViewUrl);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsListInWokspaceSiteContainsMultipleInstance", spList.MultipleDataList);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "NavigateForFormsPages", spList.NavigateForFormsPages);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "NeedUpdateSiteClientTag", NeedUpdateSiteClientTag);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "NoCrawl", spList.NoCrawl);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsAppearsInQuickLaunch", spList.OnQuickLaunch);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsReorderItemsEnabled", spList.Ordered);
                // ParentWeb is written as the parent web's title, and its ID and URL follow as
                // separate elements.
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ParentWeb", spList.ParentWeb.Title);
                XmlWriterExtensions.WriteElement<System.Guid>(MessageWriter, "ParentWebID", spList.ParentWeb.ID);

                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ParentWebUrl", spList.ParentWebUrl);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ReadOnlyUI", ReadOnlyUI);
                XmlWriterExtensions.WriteElement<int>(MessageWriter, "ReadSecuritySettings", spList.ReadSecurity);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "RequestAccessEnabled", spList.RequestAccessEnabled);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsRestrictedToAccessTemplate", spList.RestrictedTemplateList);

                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsRestrictUserUpdates", RestrictUserUpdates);
                XmlWriterExtensions.WriteElement<SPFolder>(MessageWriter, "RootFolder", spList.RootFolder);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "RootWebOnly", spList.RootWebOnly);


                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsServerTemplateFolderCreationEnabled", spList.ServerTemplateCanCreateFolders);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ShowUser", spList.ShowUser);
                if (spList.SmsAlertTemplate != null) {
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "SmsAlertTemplate", spList.SmsAlertTemplate.Name);
                }
                else {
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "SmsAlertTemplate", "");
                }
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "Title", spList.Title);
                // TitleResource is written by its name, not by its localized value.
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "TitleResource", spList.TitleResource.Name);
                XmlWriterExtensions.WriteElement<bool>(MessageWriter, "UseFormsForDisplay", spList.UseFormsForDisplay);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ValidationFormula", spList.ValidationFormula);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ValidationMessage", spList.ValidationMessage);
                XmlWriterExtensions.WriteElement<int>(MessageWriter, "Version", spList.Version);
                XmlWriterExtensions.WriteElement<int>(MessageWriter, "WriteSecuritySettings", spList.WriteSecurity);
            }
            catch (System.Exception ex) {
                LogStatus(new string[] { "List", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Collecting General data", new string[] { ex.Message, ex.StackTrace });
            }

            return true;
        }

        /// <summary>
        /// Writes a Forms element with one Form child per list form. Each Form is closed in
        /// finally, so a failing property shortens that Form without leaving it open, and
        /// formcounter counts forms written. The outer finally closes Forms, and the method always
        /// returns true.
        /// </summary>
        private bool OnCollect(SPFormCollection forms) {
            try {
                MessageWriter.WriteStartElement("Forms");
                Int32 formcounter = 0;
                foreach (SPForm formListItem in forms) {
                    int totalforms = forms.Count;
                    try {
                        MessageWriter.WriteStartElement("Form");
                        XmlWriterExtensions.WriteElement<System.Guid>(MessageWriter, "Id", formListItem.ID);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "MobileUrl", formListItem.MobileUrl);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ServerRelativeUrl", formListItem.ServerRelativeUrl);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "TemplateName", formListItem.TemplateName);
                        XmlWriterExtensions.WriteElement<PAGETYPE>(MessageWriter, "Type", formListItem.Type);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Url", formListItem.Url);
                    }
                    catch (System.Exception ex) {
                        LogStatus(new string[] { "ListForms", ex.Message });
                        ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Collecting Form data", new string[] { ex.Message, ex.StackTrace });
                    }
                    finally {
                        MessageWriter.WriteEndElement();
                        formcounter += 1;
                    }

                }
            }
            catch (System.Exception ex) {
                ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Enumarating Forms", new string[] { ex.Message });
            }
            finally {
                this.MessageWriter.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Counts the top-level elements of a markup fragment such as a view's Aggregations.
        /// </summary>
        private static int CountTopLevelElements(string markup) {
            int count = 0;
            XmlReaderSettings settings = new XmlReaderSettings();
            settings.ConformanceLevel = ConformanceLevel.Fragment;
            using (XmlReader reader = XmlReader.Create(new StringReader(markup), settings)) {
                while (reader.Read()) {
                    if (reader.NodeType == XmlNodeType.Element && reader.Depth == 0)
                        count++;
                }
            }
            return count;
        }

        /// <summary>
        /// Writes a Views element with one View per list view and sends progress before each view
        /// when the type is "List". viewitemcount1 is the number of views not yet written: with 5
        /// views, the third has counter 2 and 3 remaining. The counter rises in finally, so a
        /// failing view still moves progress on.
        /// </summary>
        private bool OnCollect(SPViewCollection views) {
            try {
                MessageWriter.WriteStartElement("Views");
                Int32 viewitemcount1 = 0;
                Int32 viewitemcounter = 0;
                foreach (SPView view in views) {
                    viewitemcount1 = views.Count - viewitemcounter;
                    if (listDataCollectorConstructor.type == "List") {
                        if (listDataCollectorConstructor.IsSource) {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource,
                                                listDataCollectorConstructor.SPSiteURL,
                                                "Collecting " + viewitemcounter + " of " + views.Count + "Views",
                                                (UInt64)views.Count,
                                                (UInt64)viewitemcounter,
                                                (UInt64)viewitemcount1,
                                                listStartTime, 67, Convert.ToInt32(listDataCollectorConstructor.jobID), "List Views");
                            SendProcessStatus(iQueAndWork);
                        }
                        else {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource, listDataCollectorConstructor.SPSiteURL,
                                                "Collecting " + viewitemcounter + " of " + views.Count + "Views",
                                                (UInt64)views.Count,
                                                (UInt64)viewitemcounter,
                                                (UInt64)viewitemcount1,
                                                listStartTime, 67, Convert.ToInt32(listDataCollectorConstructor.jobID), "List Views");
                            SendProcessStatus(iQueAndWork);
                        }
                    }
                    try {
                        MessageWriter.WriteStartElement("View");
                        XmlWriterExtensions.WriteElement<System.Guid>(MessageWriter, "ID", view.ID);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Title", view.Title);
                        // Aggregations, Formats and Joins are written as counts of their top-level
                        // elements, or as an empty string when the markup is null.
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ColumnsUsedInThisView", view.Aggregations == null ? string.Empty : CountTopLevelElements(view.Aggregations).ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "BaseViewID", view.BaseViewID);
                        XmlWriterExtensions.WriteElement<SPContentTypeId>(MessageWriter, "ContentTypeId", view.ContentTypeId);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "DefaultView", view.DefaultView);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "DefaultViewForContentType", view.DefaultViewForContentType);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsViewModifiedInHTMLEditor", view.EditorModified);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "FormatsCount", view.Formats == null ? string.Empty : CountTopLevelElements(view.Formats).ToString());
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Hidden", view.Hidden);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ImageUrl", view.ImageUrl);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IncludeRootFolder", view.IncludeRootFolder);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "InlineEditModeEnabled", view.InlineEdit);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "JoinsCount", view.Joins == null ? string.Empty : CountTopLevelElements(view.Joins).ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "DocumentLevelInView", view.Level.ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Method", view.Method);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "MobileDefaultView", view.MobileDefaultView);
                        XmlWriterExtensions.WriteElement<uint>(MessageWriter, "MobileItemLimit", view.MobileItemLimit);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "MobileSimpleViewField", view.MobileSimpleViewField);
                        XmlWriterExtensions.WriteElement<Uri>(MessageWriter, "MobileUrl", view.MobileUrl);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "MobileView", view.MobileView);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ContentApprovelType", view.ModerationType);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "TypeOfApplicationToEditView", view.OpenApplicationExtension);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ItemsCanBeReordered", view.OrderedView);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsItemsDisplayedPageByPage", view.Paged);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsPersonalView", view.PersonalView);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsReadOnlyView", view.ReadOnlyView);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsViewSupportRecurrence", view.RecurrenceRowset);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "RequiresClientIntegration", view.RequiresClientIntegration);
                        XmlWriterExtensions.WriteElement<uint>(MessageWriter, "RowLimit", view.RowLimit);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "RowLimitExceeded", view.RowLimitExceeded);
                        XmlWriterExtensions.WriteElement<SPViewScope>(MessageWriter, "Scope", view.Scope);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ServerRelativeUrl", view.ServerRelativeUrl);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsTabularView", view.TabularView);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Threaded", view.Threaded);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ToolbarTemplateName", view.ToolbarTemplateName);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ToolbarType", view.ToolbarType);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Type", view.Type);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Url", view.Url);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "XslLink", view.XslLink);
                    }
                    catch (System.Exception ex) {
                        ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Collecting View data", new string[] { ex.Message });
                    }
                    finally {
                        // Each View is closed here, so a view that failed partway is still a
                        // complete element holding the values written before the failure.
                        MessageWriter.WriteEndElement();
                        viewitemcounter += 1;
                    }
                }
            }
            catch (System.Exception ex) {
                LogStatus(new string[] { "ListViews", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Enumarating Views", new string[] { ex.Message });
            }
            finally {
                // The Views container is closed on every path, keeping the following sections
                // nested under List.
                this.MessageWriter.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Writes WorkflowAssociations with one WorkflowAssociation per association on the list,
        /// sending progress before each when the type is "List". The association stores its author
        /// as a user ID, which is written as that user's login name. Each element is closed in
        /// finally, the outer finally closes the container, and the method always returns true.
        /// </summary>
        private bool OnCollect(SPWorkflowAssociationCollection workflows) {
            try {
                MessageWriter.WriteStartElement("WorkflowAssociations");
                Int32 workflowitemcounter = 0;
                Int32 workflowitemcount1 = 0;
                foreach (SPWorkflowAssociation wfobj in workflows) {
                    workflowitemcount1 = workflows.Count - workflowitemcounter;
                    if (listDataCollectorConstructor.type == "List") {
                        if (listDataCollectorConstructor.IsSource) {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource,
                                                listDataCollectorConstructor.SPSiteURL,
                                                "Collecting" + workflowitemcounter + "of " + workflows.Count + " Workflow Associations",
                                                (UInt64)workflows.Count,
                                                (UInt64)workflowitemcounter,
                                                (UInt64)workflowitemcount1,
                                                listStartTime, 72, Convert.ToInt32(listDataCollectorConstructor.jobID), "List Workflow Associations");
                            SendProcessStatus(iQueAndWork);
                        }
                        else {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource,
                                                listDataCollectorConstructor.SPSiteURL,
                                                "Collecting" + workflowitemcounter + "of " + workflows.Count + " Workflow Associations",
                                                (UInt64)workflows.Count,
                                                (UInt64)workflowitemcounter,
                                                (UInt64)workflowitemcount1,
                                                listStartTime, 72, Convert.ToInt32(listDataCollectorConstructor.jobID), "List Workflow Associations");
                            SendProcessStatus(iQueAndWork);
                        }
                    }

                    try {
                        currentSPWorkflow = wfobj;
                        MessageWriter.WriteStartElement("WorkflowAssociation");
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowAsyncManualStart", wfobj.AllowAsyncManualStart);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowManual", wfobj.AllowManual);
                        // The author is looked up among the site collection's users; GetByID can
                        // throw for an unknown ID. If it does, the WorkflowAssociation element
                        // ends early but is still closed in finally.
                        SPUser SpUser = web.AllUsers.GetByID(wfobj.Author);
                        if (SpUser != null) {
                            XmlWriterExtensions.WriteElement<string>(MessageWriter, "Author", SpUser.LoginName);
                        }
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "AutoCleanupDays", wfobj.AutoCleanupDays);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AutoStartOnItemChange", wfobj.AutoStartChange);

                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AutoStartOnItemCreate", wfobj.AutoStartCreate);
                        // BaseTemplate is written by name. A null template throws, which ends this
                        // element early and is logged by the catch below.
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "BaseTemplate", wfobj.BaseTemplate.Name);

                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Description", wfobj.Description);

                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "CompressInstanceData", wfobj.CompressInstanceData);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ContentTypePushDown", wfobj.ContentTypePushDown);
                        XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "Created", wfobj.Created);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Enabled", wfobj.Enabled);

                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "GloballyEnabled", wfobj.GloballyEnabled);
                        XmlWriterExtensions.WriteElement<Guid>(MessageWriter, "Id", wfobj.Id);

                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "InstantiationUrl", wfobj.InstantiationUrl);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "InternalName", wfobj.InternalName);

                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "MarkedForDelete", wfobj.MarkedForDelete);
                        XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "Modified", wfobj.Modified);

                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", wfobj.Name);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "HistoryList", wfobj.HistoryListTitle);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "TaskListTitle", wfobj.TaskListTitle);

                        // PermissionsManual is written as the text form of its enum value.
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "PermissionsRequiredForStartWorkflow", wfobj.PermissionsManual.ToString());

                    }
                    catch (System.Exception ex) {
                        LogStatus(new string[] { "ListWorkflows", ex.Message });
                        ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Collecting Workflows data", new string[] { ex.Message, ex.StackTrace });
                    }
                    finally {
                        MessageWriter.WriteEndElement();
                    }
                }
            }
            catch (System.Exception ex) {
                ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Enumarating Views", new string[] { ex.Message });
            }
            finally {
                this.MessageWriter.WriteEndElement();
            }

            return true;
        }

        /// <summary>
        /// Writes UserCustomActions with one UserCustomAction per custom action on the list.
        /// useritemcount1 is the number not yet written: useritemcounter rises in finally, so 4
        /// actions report 4, 3, 2 and 1 as the loop goes on. The container is closed on every path,
        /// and the method returns true.
        /// </summary>
        private bool OnCollect(SPUserCustomActionCollection userCustomActions) {
            try {
                MessageWriter.WriteStartElement("UserCustomActions");
                Int32 useritemcounter = 0;
                Int32 useritemcount1 = 0;
                foreach (SPUserCustomAction spUserCustomActionObject in userCustomActions) {
                    useritemcount1 = userCustomActions.Count - useritemcounter;

                    if (listDataCollectorConstructor.type == "List") {
                        if (listDataCollectorConstructor.IsSource) {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource,
                                                listDataCollectorConstructor.SPSiteURL,
                                                "Collecting" + useritemcounter + "of " + userCustomActions.Count + "User CustomActions",
                                                (UInt64)userCustomActions.Count,
                                                (UInt64)useritemcounter,
                                                (UInt64)useritemcount1,
                                                listStartTime, 57, Convert.ToInt32(listDataCollectorConstructor.jobID), "List User CustomActions");
                            SendProcessStatus(iQueAndWork);
                        }
                        else {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource,
                                                listDataCollectorConstructor.SPSiteURL,
                                                "Collecting" + useritemcounter + "of " + userCustomActions.Count + "User CustomActions",
                                                (UInt64)userCustomActions.Count,
                                                (UInt64)useritemcounter,
                                                (UInt64)useritemcount1,
                                                listStartTime, 57, Convert.ToInt32(listDataCollectorConstructor.jobID), "List User CustomActions");
                            SendProcessStatus(iQueAndWork);
                        }
                    }

                    try {
                        MessageWriter.WriteStartElement("UserCustomAction");
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Group", spUserCustomActionObject.Group);
                        XmlWriterExtensions.WriteElement<System.Guid>(MessageWriter, "Id", spUserCustomActionObject.Id);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ImageUrl", spUserCustomActionObject.ImageUrl);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Location", spUserCustomActionObject.Location);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", spUserCustomActionObject.Name);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "RegistrationId", spUserCustomActionObject.RegistrationId);
                        XmlWriterExtensions.WriteElement<SPUserCustomActionRegistrationType>(MessageWriter, "RegistrationType", spUserCustomActionObject.RegistrationType);
                        XmlWriterExtensions.WriteElement<SPUserCustomActionScope>(MessageWriter, "Scope", spUserCustomActionObject.Scope);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ScriptSrc", spUserCustomActionObject.ScriptSrc);
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "Sequence", spUserCustomActionObject.Sequence);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Title", spUserCustomActionObject.Title);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Url", spUserCustomActionObject.Url);
                        // The version is written through the generic writer as a System.Version
                        // value.
                        XmlWriterExtensions.WriteElement<System.Version>(MessageWriter, "VersionOfUserCustomAction", spUserCustomActionObject.VersionOfUserCustomAction);
                    }
                    catch (System.Exception ex) {
                        LogStatus(new string[] { "ListUserCustomActions", ex.Message });
                        ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Collecting UserCustomAction data", new string[] { ex.Message });
                    }
                    finally {
                        MessageWriter.WriteEndElement();
                        useritemcounter += 1;
                    }
                }
            }
            catch (System.Exception ex) {
                ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Enumarating UserCustomActions", new string[] { ex.Message });
            }
            finally {
                this.MessageWriter.WriteEndElement();
            }
            return true;
        }



        // Added for Event Receivers Tab

        private bool OnCollect(SPEventReceiverDefinitionCollection eventReceivers) {
            try {
                MessageWriter.WriteStartElement("EventReceivers");
                Int32 eventcounter = 0;
                Int32 itemcount1 = 0;
                foreach (SPEventReceiverDefinition spEventObject in eventReceivers) {
                    itemcount1 = eventReceivers.Count - eventcounter;

                    if (listDataCollectorConstructor.type == "List") {
                        if (listDataCollectorConstructor.IsSource) {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource,
                                                listDataCollectorConstructor.SPSiteURL,
                                                "Collecting " + eventcounter + " of " + eventReceivers.Count + " Event Receivers",
                                                (UInt64)eventReceivers.Count,
                                                (UInt64)eventcounter,
                                                (UInt64)itemcount1,
                                                listStartTime, 42, Convert.ToInt32(listDataCollectorConstructor.jobID), "Event Receivers");
                            SendProcessStatus(iQueAndWork);
                        }
                        else {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource,
                                                listDataCollectorConstructor.SPSiteURL,
                                                "Collecting" + eventcounter + "of " + eventReceivers.Count + " Event Receivers",
                                                (UInt64)eventReceivers.Count,
                                                (UInt64)eventcounter,
                                                (UInt64)itemcount1,
                                                listStartTime, 42, Convert.ToInt32(listDataCollectorConstructor.jobID), "Event Receivers");
                            SendProcessStatus(iQueAndWork);
                        }
                    }
                    try {
                        currentSPEventReceiverDefinition = spEventObject;
                        MessageWriter.WriteStartElement("EventReceiver");
                        XmlWriterExtensions.WriteElement<System.Guid>(MessageWriter, "Id", spEventObject.Id);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", spEventObject.Name);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ContextItemUrl", spEventObject.ContextItemUrl);
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "Credential", spEventObject.Credential);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Data", spEventObject.Data);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Filter", spEventObject.Filter);
                        XmlWriterExtensions.WriteElement<SPEventHostType>(MessageWriter, "HostType", spEventObject.HostType);

                        XmlWriterExtensions.WriteElement<SPEventReceiverSynchronization>(MessageWriter, "Synchronization", spEventObject.Synchronization);

                        XmlWriterExtensions.WriteElement<SPEventReceiverType>(MessageWriter, "Type", spEventObject.Type);

                        // The Url element takes this class's Url property, so it is empty for
                        // every receiver.
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Url", Url);
                    }
                    catch (System.Exception ex) {
                        LogStatus(new string[] { "EventRecievers", ex.Message });
                        ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Collecting EventReceiver data", new string[] { ex.Message });
                    }
                    finally {
                        MessageWriter.WriteEndElement();
                        eventcounter += 1;
                    }
                }
            }
            catch (System.Exception ex) {
                LogStatus(new string[] { "EventRecievers", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Enumarating EventReceivers", new string[] { ex.Message });
            }
            finally {
                this.MessageWriter.WriteEndElement();
            }
            return true;
        }

        // Added for List Fields Tab
        private void OnCollect(FieldCollector ListFields, SPField spListField) {
            try {
                ListFields.WriteFieldData(spListField, MessageWriter);
            }
            catch (System.Exception ex) {
                LogStatus(new string[] { "ListFields", ex.Message });
                ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "ListColumns", new string[] { ex.Message });
            }
        }


        /// <summary>
        /// Writes ContentTypes with one ContentType element per list content type, sending progress
        /// first when the type is "List". Related collections are written as counts, with null
        /// written as 0. Each element is closed and counted in finally, and the method returns
        /// true.
        /// </summary>
        private bool OnCollect(SPContentTypeCollection sPListContentType, Boolean isContentTypeReport) {
            try {
                MessageWriter.WriteStartElement("ContentTypes");
                Int32 contentItemCount = 0;
                Int32 contentItemCount1 = 0;
                foreach (SPContentType spContentType in sPListContentType) {
                    contentItemCount1 = sPListContentType.Count - contentItemCount;

                    if (listDataCollectorConstructor.type == "List") {
                        if (listDataCollectorConstructor.IsSource) {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource,
                                                listDataCollectorConstructor.SPSiteURL,
                                                "Collecting " + contentItemCount + " of " + sPListContentType.Count + " Content Types",
                                                (UInt64)sPListContentType.Count,
                                                (UInt64)contentItemCount,
                                                (UInt64)contentItemCount1,
                                                listStartTime, 32, Convert.ToInt32(listDataCollectorConstructor.jobID), "List Content Types");
                            SendProcessStatus(iQueAndWork);
                        }
                        else {
                            iQueAndWork = new SiteJob(listDataCollectorConstructor.IsSource,
                                                listDataCollectorConstructor.SPSiteURL,
                                                "Collecting " + contentItemCount + " of " + sPListContentType.Count + " Content Types",
                                                (UInt64)sPListContentType.Count,
                                                (UInt64)contentItemCount,
                                                (UInt64)contentItemCount1,
                                                listStartTime, 32, Convert.ToInt32(listDataCollectorConstructor.jobID), "List Content Types");
                            SendProcessStatus(iQueAndWork);
                        }
                    }

                    try {
                        CurrentContentType = spContentType;
                        MessageWriter.WriteStartElement("ContentType");
                        // isContentTypeReport is written as the text "True" or "False", so the
                        // report shows which mode produced the element.
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "IsContentTypeReport", isContentTypeReport.ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Description", spContentType.Description);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "DescriptionResource", spContentType.DescriptionResource.Name);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "DisplayFormTemplateName", spContentType.DisplayFormTemplateName);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "DisplayFormUrl", spContentType.DisplayFormUrl);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "DocumentTemplate", spContentType.DocumentTemplate);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "DocumentTemplateUrl", spContentType.DocumentTemplateUrl);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "EditFormTemplateName", spContentType.EditFormTemplateName);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "EditFormUrl", spContentType.EditFormUrl);
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "EventReceivers", spContentType.EventReceivers == null ? 0 : spContentType.EventReceivers.Count);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "FeatureId", spContentType.FeatureId.ToString());
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "FieldLinksCount", spContentType.FieldLinks == null ? 0 : spContentType.FieldLinks.Count);
                        string columnReferences = string.Empty;
                        // In report mode, ColumnReferences lists the titles of the content type's
                        // fields, each followed by a comma, for example "Title,Created,".
                        if (isContentTypeReport == true) {
                            foreach (SPField field in spContentType.Fields) {
                                columnReferences = columnReferences + field.Title + ",";
                            }
                            XmlWriterExtensions.WriteElement<string>(MessageWriter, "ColumnReferences", columnReferences);
                        }

                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Group", spContentType.Group);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Hidden", spContentType.Hidden);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Id", spContentType.Id.ToString());
                        // JSLink comes from this class's property and is always empty.
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "JSLink", JSLink);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "MobileDisplayFormUrl", spContentType.MobileDisplayFormUrl);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "MobileEditFormUrl", spContentType.MobileEditFormUrl);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "MobileNewFormUrl", spContentType.MobileNewFormUrl);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", spContentType.Name);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "NameResource", spContentType.NameResource.Name);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "NewDocumentControl", spContentType.NewDocumentControl);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "NewFormTemplateName", spContentType.NewFormTemplateName);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "NewFormUrl", spContentType.NewFormUrl);
                        // A null Parent, ParentWeb or resource value throws here. The element then
                        // ends early and the catch below logs it.
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Parent", spContentType.Parent.Name);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ParentWeb", spContentType.ParentWeb.Url);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ReadOnly", spContentType.ReadOnly);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "RequireClientRenderingOnNew", spContentType.RequireClientRenderingOnNew);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ResourceFolder", spContentType.ResourceFolder.ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Scope", spContentType.Scope);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Sealed", spContentType.Sealed);
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "Version", spContentType.Version);
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "WorkflowAssociationsCount", spContentType.WorkflowAssociations == null ? 0 : spContentType.WorkflowAssociations.Count);
                    }
                    catch (System.Exception ex) {
                        LogStatus(new string[] { "ListContentType", ex.Message });
                        ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Collecting ContentType data", new string[] { ex.Message });
                    }
                    finally {
                        MessageWriter.WriteEndElement();
                        contentItemCount += 1;
                    }
                }
            }
            catch (System.Exception ex) {

                ErrorLogHost.ErrorLogger.GetInstance().Log("ListDataCollector", "Enumarating ContentType data", new string[] { ex.Message });
            }
            finally {
                this.MessageWriter.WriteEndElement();
            }
            return true;
        }
    }
}
