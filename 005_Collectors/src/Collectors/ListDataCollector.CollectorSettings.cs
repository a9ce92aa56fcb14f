/*
 * Gathers a configured report on one SharePoint list and writes it as XML into the collector's
 * message stream. OnCollect opens the site collection as the user named in the settings and stores
 * the site, web and list in shared fields. It then writes a Data header and runs each report
 * section whose category name appears in settings.Categories, with "Full" turning every section
 * on. Each section writes its own wrapper element, reports progress through SendProcessStatus when
 * the scope is "List", and records failures through AddCollectionError and the error log instead
 * of ending the run. The permission pass can also look up AD group members in a global catalog,
 * and the shared fields are usable only while OnCollect runs, because its finally block disposes
 * or clears them and closes the writer.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Diagnostics;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Xml.XPath;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using System.Web.UI.WebControls.WebParts;
using System.Text.RegularExpressions;
using System.Security.Principal;
using System.Runtime.InteropServices;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.Workflow;

namespace Collectors
{
    /// <summary>
    /// Collector for list scope: one OnCollect call produces one XML document covering the general
    /// settings, content types, event receivers, fields, forms, views, workflow associations,
    /// permissions and permission levels of the list named in the settings.
    /// </summary>
    internal class ListDataCollector : DataCollectorBase
    {

        #region Properties

        /// <summary>
        /// Reads the roles from spThisList, so it works only after OnCollect has opened the list
        /// and before its finally block sets spThisList to null. The site was opened with the
        /// settings user's token, so these are the roles of that user.
        /// </summary>
        public SPRoleDefinitionBindingCollection AllRolesForCurrentUser
        {
            get
            {
                return spThisList.AllRolesForCurrentUser;
            }
        }

        /// <summary>
        /// This property and the ones that follow return fixed values that CollectGeneralData,
        /// CollectEventReceivers and CollectContentTypes write into their output. The matching
        /// elements carry the same empty string or false for every list.
        /// </summary>
        public string EntityTypeName
        {
            get
            {
                return "";
            }
        }

        public bool FetchPropertyBagForListView
        {
            get
            {
                return false;
            }
        }

        public string ListItemEntityTypeFullName
        {
            get
            {
                return "";
            }
        }

        public bool NeedUpdateSiteClientTag
        {
            get
            {
                return false;
            }
        }

        public bool ReadOnlyUI
        {
            get
            {
                return false;
            }
        }

        public bool RestrictUserUpdates
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// CollectEventReceivers writes this value as the Url of every EventReceiver element, so
        /// all receivers get the same Url.
        /// </summary>
        public string Url
        {
            get
            {
                return "";
            }
        }

        /// <summary>
        /// CollectContentTypes writes this value as the JSLink of every ContentType element.
        /// </summary>
        public string JSLink
        {
            get
            {
                return "";
            }
        }

        public string NonHostHeaderUrl
        {
            get
            {
                return "";
            }
        }

        #endregion Properties

        #region Constructors

        /// <summary>
        /// Passes the collector name to the base class and keeps the settings for every section
        /// method. Nothing is opened here; the SharePoint objects exist only during OnCollect.
        /// </summary>
        internal ListDataCollector(Infrastructure.CollectorSettings collectorSettings)
            : base("ListDataCollector", collectorSettings)
        {
            // Every section reads settings for its category checks, the Scope gate on progress
            // reports, the job id and the site collection URL.
            this.settings = collectorSettings;
        }

        #endregion Constructors



        #region Methods

        // Collects the requested report sections of the configured list and writes them as xml
        protected override bool OnCollect()
        {
            // Each section that runs overwrites bolRet, so the result reflects the last selected
            // section. It stays false when no category matches or when an exception is thrown
            // before any section assigns it.
            bool bolRet = false;
            // One try covers every section, so an exception that escapes a section method skips
            // all later sections and goes to the catch below.
            try
            {
                // The first open uses no user token and only looks up the settings user by numeric
                // ID. A non-numeric UserId makes Convert.ToInt32 throw, and an unknown ID makes
                // GetByID throw; both end in the catch below.
                using (SPSite spSiteCollection = new SPSite(settings.SiteCollectionUrl))
                {
                    // For the length of this using block the shared field points at the object
                    // that the block disposes. It is replaced by the second open below, which is
                    // the object disposed in finally.
                    spThisSiteCollection = spSiteCollection;
                    using (SPWeb spWeb = spSiteCollection.OpenWeb())
                    {
                        userContext = spWeb.AllUsers.GetByID(Convert.ToInt32(settings.UserId));
                    }
                }

                // Reopening with the user's token makes every later read run with that user's
                // rights, including AllRolesForCurrentUser and the permission sections. This needs
                // the userContext found above, so the two opens must stay in this order.
                spThisSiteCollection = new SPSite(settings.SiteCollectionUrl, userContext.UserToken);
                spThisWeb = spThisSiteCollection.OpenWeb(settings.WebUrl);
                // The string indexer looks the list up by title. If the lookup throws, the catch
                // runs before any element has been written, so the document has no Data element.
                spThisList = spThisWeb.Lists[settings.ListName];
                // Data wraps the header values and the List element. This method ends only List
                // explicitly.
                this.xmlWriter.WriteStartElement("Data");
                // Scope is always written as "List" and identifies the kind of report to whoever
                // reads the XML.
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Scope", "List");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ReportName", settings.ReportName);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "JID", settings.JobId);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "SiteCollectionUrl", spThisSiteCollection.Url);
                Infrastructure.XmlElementWriter.WriteElement<Guid>(this.xmlWriter, "SiteCollectionID", spThisSiteCollection.ID);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "SiteUrl", spThisWeb.Url);
                // Every section writes its elements inside this List element, so the order of the
                // blocks below is the order of the sections in the output.
                this.xmlWriter.WriteStartElement("List");
                // Four category spellings select the general section. "Full" appears in every
                // condition and is the only category that turns on all sections at once.
                if (settings.Categories.Contains("Full") || settings.Categories.Contains("Lists") || settings.Categories.Contains("AllLists") || settings.Categories.Contains("Lists and Libraries"))
                {
                    bolRet = this.CollectGeneralData(spThisList);
                }

                // Three spellings select content types. The inner check decides whether column
                // references are written as well.
                if (settings.Categories.Contains("Full") || settings.Categories.Contains("List Content Types") || settings.Categories.Contains("ContentsTypesAvailableInList"))
                {
                    SPContentTypeCollection contentTypes = spThisList.ContentTypes;
                    // "Full" and "ContentsTypesAvailableInList" write the ColumnReferences element
                    // for each content type. "List Content Types" on its own writes the same
                    // elements without it.
                    if (settings.Categories.Contains("Full") || settings.Categories.Contains("ContentsTypesAvailableInList"))
                    {
                        bolRet = this.CollectContentTypes(contentTypes, true);
                    }
                    else
                    {
                        bolRet = this.CollectContentTypes(contentTypes, false);
                    }
                }

                // Event receivers are read from the list itself, not from its content types.
                if (settings.Categories.Contains("Full") || settings.Categories.Contains("Event Receivers"))
                {
                    SPEventReceiverDefinitionCollection eventReceivers = spThisList.EventReceivers;
                    bolRet = this.CollectEventReceivers(eventReceivers);
                }

                // A single FieldExporter serves every field of the list. CollectField catches each
                // field's error, so one failing field does not stop the others, and bolRet is set
                // to true once the loop ends.
                if (settings.Categories.Contains("Full") || settings.Categories.Contains("List Fields") || settings.Categories.Contains("ListColumnsInAllSite"))
                {
                    this.xmlWriter.WriteStartElement("Fields");
                    FieldExporter fieldExporter = new FieldExporter();
                    foreach (SPField field in spThisList.Fields)
                    {
                        this.CollectField(fieldExporter, field);
                    }
                    this.xmlWriter.WriteEndElement();
                    bolRet = true;
                }
                if (settings.Categories.Contains("Full") || settings.Categories.Contains("Forms"))
                {
                    // The result of CollectForms is replaced by true on the next line, so a forms
                    // section that has run always counts as a success. The views and workflow
                    // blocks below follow the same pattern.
                    SPFormCollection forms = spThisList.Forms;
                    bolRet = this.CollectForms(forms);
                    bolRet = true;
                }

                if (settings.Categories.Contains("Full") || settings.Categories.Contains("Views"))
                {
                    SPViewCollection views = spThisList.Views;
                    bolRet = this.CollectViews(views);
                    bolRet = true;
                }

                // Workflow associations are read from the list, and each Author ID is resolved
                // against the site users of spThisWeb.
                if (settings.Categories.Contains("Full") || settings.Categories.Contains("Workflow Association"))
                {
                    SPWorkflowAssociationCollection workflowAssociations = spThisList.WorkflowAssociations;
                    bolRet = this.CollectWorkflowAssociations(workflowAssociations);
                    bolRet = true;
                }

                if (settings.Categories.Contains("Full") || settings.Categories.Contains("List Permissions"))
                {
                    // Permissions are matched against the groups and site users of the list's
                    // parent web, not against the list's own role assignment members.
                    SPGroupCollection groups = spThisList.ParentWeb.Groups;
                    SPUserCollection users = spThisList.ParentWeb.SiteUsers;
                    bolRet = this.OnCollectListPermission(groups,users);
                }

                // Permission levels come from the list's role assignments and are written by the
                // OnCollect overload that takes that collection.
                if (settings.Categories.Contains("Full") || settings.Categories.Contains("List Permission Levels"))
                {
                    SPRoleAssignmentCollection spRoleAssignmentCollection = spThisList.RoleAssignments;
                    bolRet = this.OnCollect(spRoleAssignmentCollection);
                }
                // Ends the List element. It runs only when no exception escaped a section, because
                // the catch path skips it.
                this.xmlWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                // The error is recorded once under the tag "List" for the report and once in the
                // diagnostics log. This is the only place where an exception from the user lookup
                // or the list lookup is handled.
                this.AddCollectionError(new string[] { "List", ex.Message });
                DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                // The null checks cover failures before the second open. spThisList belongs to the
                // web, so it is only cleared and not disposed.
                if (spThisSiteCollection != null)
                {
                    spThisSiteCollection.Dispose();
                }
                if (spThisWeb != null)
                {
                    spThisWeb.Dispose();
                }
                spThisList = null;
                // Flushing and closing the writer completes the output. Rewinding the message
                // stream to 0 lets the reader start at the beginning; this happens on success and
                // on failure alike.
                this.xmlWriter.Flush();
                this.xmlWriter.Close();
                this.collectedMessage.MessageStream.Position = 0L;
            }
            return bolRet;
        }

        /// <summary>
        /// Writes one ListPermission element for each pairing of a site group or site user with a
        /// matching role assignment on the list, listing the names of the assignment's role
        /// definitions. Groups are matched by name and users by member ID, and every principal is
        /// compared against every assignment. The method has no try block of its own, so any
        /// exception ends both passes and is handled by OnCollectListPermission.
        /// </summary>
        public bool CollectPermission(SPGroupCollection groups, SPUserCollection users)
        {
            bool bolRet = false;
            SPRoleAssignmentCollection roleAssignments;
            // This empty collection is replaced by each matching assignment's bindings before it
            // is read.
            SPRoleDefinitionBindingCollection roleDefinitionBindings = new SPRoleDefinitionBindingCollection();
            // Every entry in the group pass is labelled "SharePoint Group". The user pass replaces
            // the label with GetAccountType's result.
            string accountType = "SharePoint Group";
            int processed = 0;
            int total = 0;
            int remaining = 0;
            foreach (SPGroup group in groups)
            {
                roleAssignments = spThisList.RoleAssignments;
                // total grows by groups.Count on each pass of the outer loop: with 3 groups it
                // reads 3, then 6, then 9. processed counts written entries, and remaining is
                // total minus processed at the start of each group.
                total += groups.Count;
                remaining = total - processed;
                foreach (SPRoleAssignment roleAssignment in roleAssignments)
                {
                    // A status is sent for every role assignment examined, whether it matches or
                    // not, and only when the scope is "List". The scheduled and on-demand branches
                    // build the same status.
                    if (settings.Scope == "List")
                    {
                        if (settings.IsScheduledJob)
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting group " + processed + " of " + total + " List Permissions", Convert.ToUInt64(total), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 27, Convert.ToInt32(settings.JobId), "List Permissions");
                            SendProcessStatus(processStatus);
                        }
                        else
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting group " + processed + " of " + total + " List Permissions", Convert.ToUInt64(total), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 27, Convert.ToInt32(settings.JobId), "List Permissions");
                            SendProcessStatus(processStatus);
                        }
                    }
                    // A group matches an assignment when the display names are equal.
                    if (group.Name == roleAssignment.Member.Name)
                    {
                        roleDefinitionBindings = roleAssignment.RoleDefinitionBindings;
                        string roleNames = string.Empty;

                        // Builds a comma-separated list. Bindings Read and Contribute give
                        // "Read,Contribute,", and the Substring below removes the last comma to
                        // give "Read,Contribute".
                        foreach (SPRoleDefinition roleDefinition in roleDefinitionBindings)
                        {
                            roleNames = roleNames + roleDefinition.Name + ",";
                        }
                        // If the assignment has no bindings, roleNames is empty and Substring(0,
                        // -1) throws ArgumentOutOfRangeException, which ends the method.
                        roleNames = roleNames.Substring(0, roleNames.Length - 1);
                        this.xmlWriter.WriteStartElement("ListPermission");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "WebURL", spThisWeb.Url);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "WebTitle", spThisWeb.Title);
                        // Type is always written as "Unique" and UniqueAncestor as empty, whatever
                        // the list's inheritance state.
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Type", "Unique");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "UniqueAncestor", "");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Name", roleNames);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "AccountType", accountType);
                        this.xmlWriter.WriteStartElement("Group");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Name", group.Name);
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "ID", group.ID);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Description", group.Description);
                        // Owner is passed as an SPMember to the generic element writer, which
                        // decides its text form.
                        Infrastructure.XmlElementWriter.WriteElement<SPMember>(this.xmlWriter, "Owner", group.Owner);
                        this.xmlWriter.WriteEndElement();
                        this.xmlWriter.WriteEndElement();
                        processed++;
                    }
                }
            }
            // The counters are reset so that the user pass reports progress from zero, with the
            // same growth of total per user as in the group pass.
            processed = 0;
            total = 0;
            remaining = 0;
            // One list is reused for every user and cleared at the start of each iteration, so
            // after GetAccountType it holds only the current user's AD group members.
            List<string> memberCollection = new List<string>();
            foreach (SPUser user in users)
            {
                memberCollection.Clear();

                // The account type is computed before the assignments are scanned. For an AD group
                // this can query the global catalog even when the group holds no assignment on the
                // list.
                accountType = GetAccountType(user, memberCollection);

                roleAssignments = spThisList.RoleAssignments;
                // total grows by users.Count per user: with 4 site users it reads 4, 8, 12, 16.
                total += users.Count;
                remaining = total - processed;
                foreach (SPRoleAssignment roleAssignment in roleAssignments)
                {
                    if (settings.Scope == "List")
                    {
                        if (settings.IsScheduledJob)
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting user " + processed + " of " + total + " List Permissions", Convert.ToUInt64(total), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 27, Convert.ToInt32(settings.JobId), "List Permissions");
                            SendProcessStatus(processStatus);
                        }
                        else
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting user " + processed + " of " + total + " List Permissions", Convert.ToUInt64(total), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 27, Convert.ToInt32(settings.JobId), "List Permissions");
                            SendProcessStatus(processStatus);
                        }
                    }
                    // A user matches an assignment when the member ID is equal. Names are not
                    // compared in this pass.
                    if (user.ID == roleAssignment.Member.ID)
                    {
                        roleDefinitionBindings = roleAssignment.RoleDefinitionBindings;
                        string roleNames = string.Empty;

                        foreach (SPRoleDefinition roleDefinition in roleDefinitionBindings)
                        {
                            roleNames = roleNames + roleDefinition.Name + ",";
                        }
                        // The same trailing-comma removal as in the group pass applies, and it
                        // throws in the same way when the assignment has no bindings.
                        roleNames = roleNames.Substring(0, roleNames.Length - 1);
                        this.xmlWriter.WriteStartElement("ListPermission");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "WebURL", spThisWeb.Url);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "WebTitle", spThisWeb.Title);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Type", "Unique");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "UniqueAncestor", "");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Name", roleNames);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "AccountType", accountType);
                        // The User element carries only the name and the ID. The AD member list
                        // gathered by GetAccountType is not written here.
                        this.xmlWriter.WriteStartElement("User");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Name", user.Name);
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "ID", user.ID);
                        this.xmlWriter.WriteEndElement();
                        this.xmlWriter.WriteEndElement();

                        processed++;
                    }

                }


            }
            // bolRet is never set to true in this method, so it returns false whenever it
            // completes. OnCollectListPermission replaces that value with true.
            return bolRet;
        }

        public bool OnCollectListPermission(SPGroupCollection groups, SPUserCollection users)
        {
            // Returns true when CollectPermission completes and false when it throws.
            bool bolRet = false;
            try
            {
                // ListPermissions wraps every entry that CollectPermission writes. The finally
                // block ends it even after an exception, so the List element stays well nested for
                // the permission-level section that may follow.
                this.xmlWriter.WriteStartElement("ListPermissions");
                // Both branches make the same call, so permissions are collected the same way
                // whether the list has unique role assignments or inherits them.
                if (spThisList.HasUniqueRoleAssignments)
                {
                        bolRet = this.CollectPermission(groups, users);
                }
                else
                {
                    bolRet = this.CollectPermission(groups, users);
                }
                bolRet = true;
            }
            catch (Exception ex)
            {
                // Failures are recorded under the tag "ListPermissions". Entries written before
                // the exception remain in the output.
                this.AddCollectionError(new string[] { "ListPermissions", ex.Message });
                DiagnosticsHost.ErrorLogHost.Instance().Write("WebdataCollector", "OnCollect Site Permission", new string[] { ex.Message });
            }
            finally
            {
                this.xmlWriter.WriteEndElement();
            }
            return bolRet;
        }

        /// <summary>
        /// Collect the Permission Level from list
        /// </summary>
        /// <param name="spRoleAssignmentCollection">SharePoint List Permission Levels</param>
        public bool OnCollect(SPRoleAssignmentCollection spRoleAssignmentCollection)
        {
            // Writes one ListPermissionLevels element per role assignment, containing a Level
            // element for each role definition bound to it. A definition bound to several
            // principals is therefore written once for each of them.
            bool bolRet = false;
            SPRoleDefinitionBindingCollection roleDefinitionBindings = new SPRoleDefinitionBindingCollection();
            int processed = 0;
            int total = 0;
            int remaining = 0;
            foreach (SPRoleAssignment roleAssignment in spRoleAssignmentCollection)
            {
                // The initial empty collection from the line above is replaced before it is read.
                roleDefinitionBindings = roleAssignment.RoleDefinitionBindings;
                // total adds each assignment's binding count as it is reached. Assignments with 2
                // and then 3 bindings give total 2 and then 5, and the first definition of the
                // second assignment reports processed 2 and remaining 3.
                total += roleAssignment.RoleDefinitionBindings.Count;
                this.xmlWriter.WriteStartElement("ListPermissionLevels");
                foreach (SPRoleDefinition roleDefinition in roleDefinitionBindings)
                {
                    remaining = total - processed;
                    // The status is sent before the Level element is written, so processed counts
                    // the definitions already finished.
                    if (settings.Scope == "List")
                    {
                        if (settings.IsScheduledJob)
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting" + processed + "of " + total + "permission levels", Convert.ToUInt64(total), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 37, Convert.ToInt32(settings.JobId), "permission levels");
                            SendProcessStatus(processStatus);
                        }
                        else
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting" + processed + "of " + total + "permission levels", Convert.ToUInt64(total), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 37, Convert.ToInt32(settings.JobId), "permission levels");
                            SendProcessStatus(processStatus);
                        }
                    }
                    // The inner try and finally keep each Level balanced: if reading a property
                    // throws, the element is still ended and processed still advances, and the
                    // values written before the error stay in the output.
                    try
                    {
                        this.xmlWriter.WriteStartElement("Level");
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "Id", roleDefinition.Id);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Name", roleDefinition.Name);
                        Infrastructure.XmlElementWriter.WriteElement<SPBasePermissions>(this.xmlWriter, "BasePermissions", roleDefinition.BasePermissions);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Description", roleDefinition.Description);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "Hidden", roleDefinition.Hidden);
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "Order", roleDefinition.Order);
                        Infrastructure.XmlElementWriter.WriteElement<SPRoleType>(this.xmlWriter, "Type", roleDefinition.Type);
                    }
                    catch (Exception ex)
                    {
                        // An error on one definition is recorded under "ListPermissionLevels", and
                        // the loop goes on with the next definition.
                        this.AddCollectionError(new string[] { "ListPermissionLevels", ex.Message });
                        DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "Collecting permission levels", new string[] { ex.Message });
                    }
                    finally
                    {
                        this.xmlWriter.WriteEndElement();
                        processed++;
                    }
                }
                this.xmlWriter.WriteEndElement();
                // true is set after the first assignment has been written. An empty collection
                // writes nothing and returns false.
                bolRet = true;
            }
            return bolRet;
        }

        private string GetAccountType(SPUser user, List<string> memberCollection)
        {
            // Returns "AD group" for domain-group principals and "User" for all others. For an AD
            // group with a configured global catalog, it also fills memberCollection through
            // GetADGroupMembers. Any exception is logged with the user's name and leaves the label
            // already set, so an AD group whose lookup fails is still reported as "AD group".
            string accountType = "";
            try
            {
                if (user.IsDomainGroup)
                {
                    accountType = "AD group";
                    string strGCName = "";
                    string strUserName = "";
                    string strPassword = "";

                    // When GlobalCatalogName is null or empty, the lookup is skipped and
                    // memberCollection stays empty.
                    strGCName = settings.GlobalCatalogName;

                    if (!string.IsNullOrEmpty(strGCName))
                    {
                        string sid = null;

                        XmlDocument doc = new XmlDocument();
                        // With XmlResolver set to null, LoadXml does not resolve external
                        // resources that the user's XML refers to.
                        doc.XmlResolver = null;

                        // The principal's XML is parsed only to read the Sid attribute of its
                        // first node.
                        doc.LoadXml(user.Xml);

                        if (doc == null)
                        {
                            DiagnosticsHost.ErrorLogHost.Instance().Write("SiteReportCategory", "WriteSitePermissionsInfoIntoDB()", new string[0]);
                        }
                        else
                        {
                            // If the Sid attribute is missing, the indexer returns null and
                            // reading Value throws, which ends in the catch below. An empty
                            // attribute falls through to the login-name fallback.
                            sid = doc.FirstChild.Attributes["Sid"].Value.ToString();
                            if (string.IsNullOrEmpty(sid))
                            {
                                // Takes the part after the first '|': "a|b" gives "b". A login
                                // name without '|' throws IndexOutOfRangeException, which is
                                // caught below.
                                sid = user.LoginName.Split('|')[1];
                            }

                            // The member names are added to the list the caller passed in. The
                            // label is already set, so the lookup result does not affect the
                            // return value.
                            GetADGroupMembers(strGCName, strUserName, strPassword, user.Name, sid, ref memberCollection);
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
                DiagnosticsHost.ErrorLogHost.Instance().Write("SiteReportCategory", "GetAccountType()", new string[] { ex.Message + " - " + user.Name });
            }
            return accountType;
        }


        /// <summary>
        /// Getting ADGroupMembers.
        /// </summary>
        /// <param name="GCName">GC Name</param>
        /// <param name="userName">User Name</param>
        /// <param name="password">Password</param>
        /// <param name="groupName">Group Name</param>
        /// <param name="sidValue">Sid Value</param>
        /// <param name="memberCollection">String List Collection</param>
        public void GetADGroupMembers(string GCName, string userName, string password, string groupName, string sidValue, ref List<string> memberCollection)
        {
            // Finds the AD group whose objectSid equals sidValue in the global catalog and adds
            // one entry per member to memberCollection. It binds to RootDSE to read the default
            // naming context, searches the subtree under that context, then binds to each member
            // over LDAP to read its name and turns SID-shaped names into account names when they
            // translate. Each stage has its own catch that logs the step and the path in use, so
            // no failure reaches the caller; a failure only reduces or changes what is added.
            System.DirectoryServices.DirectoryEntry ldapRoot = null;
            System.DirectoryServices.DirectorySearcher srchLDAP = null;

            string LDAPStr = "";
            string pstNamingContext = "";
            // Only the name, objectsid and member attributes are loaded for each search result.
            string[] strfind = new string[] { "name", "objectsid", "member" };
            // The SID is escaped before it goes into the filter: a sidValue of "abc" gives
            // (&(ObjectClass=group)(objectSid=abc)).
            string strFilter = "(&(ObjectClass=group)(objectSid=" + EscapeLdapFilterValue(sidValue) + "))";

            string distinguishedName = "";

            LDAPStr = "GC://" + GCName;
            if (!string.IsNullOrEmpty(GCName))
            {
                LDAPStr += "/";
            }
            LDAPStr += "RootDSE";

            try
            {
                ldapRoot = new System.DirectoryServices.DirectoryEntry(LDAPStr);
                try
                {
                    // If DefaultNamingContext is missing, reading Value.ToString() throws. The
                    // error is logged and pstNamingContext stays empty.
                    pstNamingContext = ldapRoot.Properties["DefaultNamingContext"].Value.ToString();
                }
                catch (Exception ex)
                {
                    DiagnosticsHost.ErrorLogHost.Instance().Write("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in retrieving naming context", ex.Message, LDAPStr });
                }

                LDAPStr = "GC://" + GCName;
                if (!string.IsNullOrEmpty(pstNamingContext))
                {
                    if (!string.IsNullOrEmpty(GCName))
                    {
                        LDAPStr += "/";
                    }
                    LDAPStr += pstNamingContext;
                }

                ldapRoot = null;
                try
                {
                    ldapRoot = new System.DirectoryServices.DirectoryEntry(LDAPStr);
                    try
                    {
                        // Subtree scope searches every level below the naming context for the
                        // group.
                        srchLDAP = new System.DirectoryServices.DirectorySearcher(ldapRoot, strFilter, strfind, System.DirectoryServices.SearchScope.Subtree);
                        try
                        {
                            System.DirectoryServices.SearchResultCollection Results = srchLDAP.FindAll();
                            // A search with no results writes only a log entry, and
                            // memberCollection is left unchanged.
                            if (Results.Count >= 1)
                            {
                                foreach (System.DirectoryServices.SearchResult tResult in Results)
                                {
                                    // A group whose member attribute holds values adds one entry
                                    // per value, and continue skips the "no members" log. A group
                                    // with no member values reaches that log instead.
                                    if (tResult.Properties["member"].Count >= 1)
                                    {
                                        foreach (var objMember in tResult.Properties["member"])
                                        {
                                            distinguishedName = objMember.ToString();
                                            try
                                            {
                                                ldapRoot = null;
                                                LDAPStr = "LDAP://" + GCName;
                                                if (!string.IsNullOrEmpty(GCName))
                                                {
                                                    LDAPStr += "/";
                                                }
                                                LDAPStr += distinguishedName;
                                                ldapRoot = new System.DirectoryServices.DirectoryEntry(LDAPStr);
                                                try
                                                {
                                                    // DirectoryEntry.Name is the relative name, such as
                                                    // "CN=abc". The Substring removes the prefix:
                                                    // IndexOf gives 0, so the start is 3 and the length
                                                    // is 6 - 3 = 3, giving "abc". If "CN=" appears later
                                                    // than the start, the range runs past the end and
                                                    // throws, and that catch leaves the unstripped name
                                                    // in distinguishedName.
                                                    distinguishedName = ldapRoot.Name;
                                                    distinguishedName = distinguishedName.Substring(((distinguishedName.IndexOf("CN=") + 3)), (distinguishedName.Length - 3));

                                                    SecurityIdentifier sidReference = null;
                                                    Type ntAccountType = typeof(NTAccount);
                                                    IdentityReference identityRef = null;

                                                    try
                                                    {
                                                        // The SecurityIdentifier constructor accepts only
                                                        // SID strings, so an ordinary name throws here and
                                                        // is logged, keeping the stripped name. An account
                                                        // SID is translated to its NTAccount form,
                                                        // DOMAIN\name.
                                                        sidReference = new SecurityIdentifier(distinguishedName);

                                                        if (sidReference.IsAccountSid())
                                                        {
                                                            identityRef = sidReference.Translate(ntAccountType);

                                                            distinguishedName = identityRef.ToString();
                                                        }
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        DiagnosticsHost.ErrorLogHost.Instance().Write("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in finding name of SID", ex.Message, distinguishedName });
                                                    }

                                                    ntAccountType = null;
                                                    identityRef = null;
                                                    sidReference = null;

                                                    ldapRoot = null;
                                                }
                                                catch (Exception ex)
                                                {
                                                    DiagnosticsHost.ErrorLogHost.Instance().Write("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in find of Native Path  to retrieve member properties", ex.Message, LDAPStr });
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                DiagnosticsHost.ErrorLogHost.Instance().Write("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in find of ads path to retrieve member properties", ex.Message, LDAPStr });
                                            }
                                            // The value is added even after a binding or
                                            // translation error. If binding failed, it is the
                                            // member's raw distinguished name from the search
                                            // result.
                                            memberCollection.Add(distinguishedName);
                                        }

                                        continue;
                                    }

                                    DiagnosticsHost.ErrorLogHost.Instance().Write("WebDataCollector", "GetADGroupMembers()", new string[] { "No members found for the given group", groupName });
                                }
                            }
                            else
                            {
                                DiagnosticsHost.ErrorLogHost.Instance().Write("WebDataCollector", "GetADGroupMembers()", new string[] { "No matching group found, since search result is zero", groupName });
                            }
                            // The search results are disposed only on this path. An exception from
                            // FindAll or the loop goes to the catch below instead.
                            Results.Dispose();
                            Results = null;
                        }
                        catch (Exception ex)
                        {
                            DiagnosticsHost.ErrorLogHost.Instance().Write("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in find of ads path to retrieve properties", ex.Message, LDAPStr });
                        }

                    }
                    catch (Exception ex)
                    {
                        DiagnosticsHost.ErrorLogHost.Instance().Write("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in search of ads path to retrieve properties", ex.Message, LDAPStr });
                    }

                    srchLDAP = null;

                }
                catch (Exception ex)
                {
                    DiagnosticsHost.ErrorLogHost.Instance().Write("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in binding to ads path to retrieve properties", ex.Message, LDAPStr });
                }
                ldapRoot = null;

            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.Instance().Write("WebDataCollector", "GetADGroupMembers()", new string[] { "Error in binding to ads path to retrieve naming context", ex.Message, LDAPStr });
            }
            ldapRoot = null;

        }

        /// <summary>
        /// Replaces backslash, asterisk, parentheses and NUL with backslash-hex escapes, so the
        /// value is matched literally inside an LDAP filter. For example "a(b*" becomes "a\28b\2a".
        /// A null or empty value is returned unchanged.
        /// </summary>
        private static string EscapeLdapFilterValue(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }
            StringBuilder escaped = new StringBuilder();
            // Each character is handled once, so the backslashes added for escapes are never
            // escaped again.
            foreach (char character in value)
            {
                switch (character)
                {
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
                        escaped.Append(character);
                        break;
                }
            }
            return escaped.ToString();
        }

        /// <summary>
        /// Collecting the General Data from list
        /// </summary>
        /// <param name="web">SPList</param>
        private bool CollectGeneralData(SPList web)
        {
            // Writes the list's general settings as flat child elements of List, mixing values
            // read from the list, fixed values from this class's properties and literal empty
            // strings. An exception stops at the failing property and keeps the elements already
            // written. It is recorded with the stack trace, and true is still returned.
            try
            {
                // Sets the shared list field to the list being written, because
                // AllRolesForCurrentUser reads from that field. OnCollect passes the same list, so
                // the value does not change there.
                spThisList = web;
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "JobId", settings.JobId);
                Infrastructure.XmlElementWriter.WriteElement<Guid>(this.xmlWriter, "ID", web.ID);
                // A list without an alert template gets an empty AlertTemplate element instead of
                // a null value.
                if (web.AlertTemplate != null)
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "AlertTemplate", web.AlertTemplate.DisplayName);
                else
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "AlertTemplate", "");
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "AllowContentTypes", web.AllowContentTypes);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "AllowDeletion", web.AllowDeletion);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "AllowEveryoneViewItems", web.AllowEveryoneViewItems);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "AllowMultiResponses", web.AllowMultiResponses);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "AllowRssFeeds", web.AllowRssFeeds);
                string roleNames = string.Empty;

                // Joins the role names and keeps the trailing comma, for example "Read,Edit,". A
                // user with no roles gets an empty string.
                foreach (SPRoleDefinition roleDefinition in AllRolesForCurrentUser)
                {

                    roleNames = roleNames + roleDefinition.Name + ",";
                }
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "AllRolesForCurrentUser", roleNames);
                Infrastructure.XmlElementWriter.WriteElement<SPUser>(this.xmlWriter, "Author", web.Author);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "BaseType", web.BaseType.ToString());
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "CanReceiveEmail", web.CanReceiveEmail);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "ContentTypesEnabled", web.ContentTypesEnabled);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DefaultDisplayFormUrl", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DefaultEditFormUrl", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DefaultItemOpenUseListSetting", "false");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DefaultNewFormUrl", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DefaultViewUrl", web.DefaultViewUrl);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Direction", web.Direction);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DisableGridEditing", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DraftVersionVisibility", web.DraftVersionVisibility.ToString());
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "EmailAlias", web.EmailAlias);
                // Several element names differ from the SPList property they are read from, for
                // example EmailNotificationEnabled from EnableAssignToEmail,
                // ContentApprovalEnabled from EnableModeration and RSSSyndicationEnabled from
                // EnableSyndication. Readers of the XML see only the element names.
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "EmailNotificationEnabled", web.EnableAssignToEmail);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "EnableAttachments", web.EnableAttachments);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "ListDeployedWithDependentList", web.EnableDeployWithDependentList);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "EnableFolderCreation", web.EnableFolderCreation);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "EnableMinorVersions", web.EnableMinorVersions);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "ContentApprovalEnabled", web.EnableModeration);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "EnablePeopleSelector", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "EnableResourceSelector", "");
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "EnableSchemaCaching", web.EnableSchemaCaching);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "RSSSyndicationEnabled", web.EnableSyndication);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "EnableThrottling", "");
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "VersioningEnabled", web.EnableVersioning);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "EnforceDataValidation", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "EntityTypeName", EntityTypeName);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "ExcludeFromTemplate", web.ExcludeFromTemplate);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "FetchPropertyBagForListView", FetchPropertyBagForListView);
                // The folder and form counts fall back to 0 when the collection is null. Reading
                // Folders can still take time on a large list.
                Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "FoldersCount", (web.Folders == null) ? 0 : web.Folders.Count);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "ForceCheckout", web.ForceCheckout);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ForceDefaultContentType", "");
                Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "FormsCount", (web.Forms == null) ? 0 : web.Forms.Count);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "HasExternalDataSource", "");
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "HasUniqueRoleAssignments", web.HasUniqueRoleAssignments);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "Hidden", web.Hidden);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ImageUrl", web.ImageUrl);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsInformationRightsManagementEnabled", web.IrmEnabled);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsInformationRightsManagementExpired", web.IrmExpire);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsInformationRightsManagementRejectionEnabled", web.IrmReject);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "IsApplicationList", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "IsSiteAssetsLibrary", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "IsThrottled", "");
                Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "ItemCount", web.ItemCount);
                Infrastructure.XmlElementWriter.WriteElement<DateTime>(this.xmlWriter, "LastItemDeletedDate", web.LastItemDeletedDate);
                Infrastructure.XmlElementWriter.WriteElement<DateTime>(this.xmlWriter, "LastItemModifiedDate", web.LastItemModifiedDate);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ListItemEntityTypeFullName", ListItemEntityTypeFullName);
                Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "MajorVersionLimit", web.MajorVersionLimit);
                Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "MajorWithMinorVersionsLimit", web.MajorWithMinorVersionsLimit);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "MobileDefaultDisplayFormUrl", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "MobileDefaultEditFormUrl", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "MobileDefaultNewFormUrl", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "MobileDefaultView", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "MobileDefaultViewUrl", web.MobileDefaultViewUrl);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsListInWokspaceSiteContainsMultipleInstance", web.MultipleDataList);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "NavigateForFormsPages", "");
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "NeedUpdateSiteClientTag", NeedUpdateSiteClientTag);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "NoCrawl", web.NoCrawl);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsAppearsInQuickLaunch", web.OnQuickLaunch);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsReorderItemsEnabled", web.Ordered);
                // The parent web's title and ID are read from its object, while ParentWebUrl comes
                // from the list's own property.
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ParentWeb", web.ParentWeb.Title);
                Infrastructure.XmlElementWriter.WriteElement<Guid>(this.xmlWriter, "ParentWebID", web.ParentWeb.ID);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ParentWebUrl", web.ParentWebUrl);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "ReadOnlyUI", ReadOnlyUI);
                // ReadSecurity and WriteSecurity are written as the raw integers the list reports.
                Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "ReadSecuritySettings", web.ReadSecurity);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "RequestAccessEnabled", web.RequestAccessEnabled);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsRestrictedToAccessTemplate", web.RestrictedTemplateList);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsRestrictUserUpdates", RestrictUserUpdates);
                Infrastructure.XmlElementWriter.WriteElement<SPFolder>(this.xmlWriter, "RootFolder", web.RootFolder);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "RootWebOnly", "");
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsServerTemplateFolderCreationEnabled", web.ServerTemplateCanCreateFolders);
                Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "ShowUser", web.ShowUser);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "SmsAlertTemplate", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Title", web.Title);
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "TitleResource", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "UseFormsForDisplay", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ValidationFormula", "");
                Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ValidationMessage", "");
                Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "Version", web.Version);
                Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "WriteSecuritySettings", web.WriteSecurity);
            }
            catch (Exception ex)
            {
                this.AddCollectionError(new string[] { "List", ex.Message });
                DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "Collecting General data", new string[] { ex.Message, ex.StackTrace });
            }
            // Always returns true, so OnCollect cannot tell from the result whether this section
            // failed. Failures appear only as collection errors.
            return true;
        }

        /// <param name="forms">Sharepoint Form Collections</param>
        private bool CollectForms(SPFormCollection forms)
        {

            // Writes a Forms element with one Form element per form. Each Form is ended in its own
            // finally, and Forms is ended in the outer finally, so a failing form or a failed
            // enumeration still leaves balanced XML. A failed enumeration is only logged, not
            // added as a collection error, and true is always returned.
            try
            {
                this.xmlWriter.WriteStartElement("Forms");
                foreach (SPForm form in forms)
                {
                    try
                    {
                        this.xmlWriter.WriteStartElement("Form");
                        Infrastructure.XmlElementWriter.WriteElement<Guid>(this.xmlWriter, "Id", form.ID);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "MobileUrl", "");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ServerRelativeUrl", form.ServerRelativeUrl);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "TemplateName", form.TemplateName);
                        // The form's page type is an enum passed to the generic writer, which
                        // decides its text form.
                        Infrastructure.XmlElementWriter.WriteElement<PAGETYPE>(this.xmlWriter, "Type", form.Type);

                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Url", form.Url);
                    }
                    catch (Exception ex)
                    {
                        this.AddCollectionError(new string[] { "ListForms", ex.Message });
                        DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "Collecting Form data", new string[] { ex.Message, ex.StackTrace });
                    }
                    finally
                    {
                        this.xmlWriter.WriteEndElement();
                    }
                }
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "Enumarating Forms", new string[] { ex.Message });
            }
            finally
            {
                this.xmlWriter.WriteEndElement();
            }
            return true;
        }

        #region Audit Writing


        /// <param name="views">SharePoint Views Collections</param>
        private bool CollectViews(SPViewCollection views)
        {
            // Writes a Views element with one View element per view, and sends a progress status
            // before each view when the scope is "List". The per-view and outer finally blocks
            // keep the XML balanced. Per-view errors are only logged, while enumeration errors are
            // also added as collection errors under "ListViews".
            try
            {
                this.xmlWriter.WriteStartElement("Views");
                int processed = 0;
                int remaining = 0;
                foreach (SPView view in views)
                {
                    // total is read from views.Count on each pass. With 4 views the statuses
                    // report 0 of 4 with 4 remaining, then 1 of 4 with 3 remaining, and so on.
                    int total = views.Count;
                    remaining = total - processed;
                    if (settings.Scope == "List")
                    {
                        if (settings.IsScheduledJob)
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting " + processed + " of " + views.Count + "Views", Convert.ToUInt64(views.Count), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 67, Convert.ToInt32(settings.JobId), "List Views");
                            SendProcessStatus(processStatus);
                        }
                        else
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting " + processed + " of " + views.Count + "Views", Convert.ToUInt64(views.Count), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 67, Convert.ToInt32(settings.JobId), "List Views");
                            SendProcessStatus(processStatus);
                        }
                    }

                    try
                    {
                        this.xmlWriter.WriteStartElement("View");
                        Infrastructure.XmlElementWriter.WriteElement<Guid>(this.xmlWriter, "ID", view.ID);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Title", view.Title);
                    // ColumnsUsedInThisView holds the number of top-level elements in the view's
                    // aggregation markup, or an empty string when there is none. FormatsCount
                    // below is computed the same way from the view's formats markup.
                    if (view.Aggregations != null)
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ColumnsUsedInThisView", CountMarkupElements(view.Aggregations).ToString());
                    else
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ColumnsUsedInThisView", string.Empty);

                    // If CountMarkupElements throws on malformed markup, the rest of this view's
                    // elements are skipped, but the finally block still ends the View element.
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "BaseViewID", view.BaseViewID);
                    Infrastructure.XmlElementWriter.WriteElement<SPContentTypeId>(this.xmlWriter, "ContentTypeId", view.ContentTypeId);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "DefaultView", view.DefaultView);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "DefaultViewForContentType", view.DefaultViewForContentType);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsViewModifiedInHTMLEditor", view.EditorModified);
                    if (view.Formats != null)
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "FormatsCount", CountMarkupElements(view.Formats).ToString());
                    else
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "FormatsCount", string.Empty);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "Hidden", view.Hidden);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ImageUrl", view.ImageUrl);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IncludeRootFolder", view.IncludeRootFolder);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "InlineEditModeEnabled", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "JoinsCount", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DocumentLevelInView", view.Level.ToString());
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Method", "");
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "MobileDefaultView", view.MobileDefaultView);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "MobileItemLimit", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "MobileSimpleViewField", "");
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "MobileUrl", "");
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "MobileView", view.MobileView);
                    // Several element names here again differ from the SPView property they are
                    // read from, for example ContentApprovelType from ModerationType and
                    // IsItemsDisplayedPageByPage from Paged.
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ContentApprovelType", view.ModerationType);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "TypeOfApplicationToEditView", view.OpenApplicationExtension);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "ItemsCanBeReordered", view.OrderedView);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsItemsDisplayedPageByPage", view.Paged);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsPersonalView", view.PersonalView);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsReadOnlyView", view.ReadOnlyView);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsViewSupportRecurrence", view.RecurrenceRowset);
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "RequiresClientIntegration", view.RequiresClientIntegration);
                    Infrastructure.XmlElementWriter.WriteElement<uint>(this.xmlWriter, "RowLimit", view.RowLimit);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "RowLimitExceeded", view.RowLimitExceeded);
                    Infrastructure.XmlElementWriter.WriteElement<SPViewScope>(this.xmlWriter, "Scope", view.Scope);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ServerRelativeUrl", view.ServerRelativeUrl);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "IsTabularView", "");
                    Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "Threaded", view.Threaded);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ToolbarTemplateName", view.ToolbarTemplateName);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ToolbarType", view.ToolbarType);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Type", view.Type);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Url", view.Url);
                    Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "XslLink", "");
                    } 
                    catch (Exception ex)
                    {
                        // Per-view failures are logged without a collection error, unlike the
                        // other section methods. The loop goes on with the next view.
                        DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "Collecting View data", new string[] { ex.Message });
                    }
                    finally
                    {
                        this.xmlWriter.WriteEndElement();
                        // processed advances even for a view that failed, so the next status
                        // counts it as done.
                        processed++;
                    }
                }
            }
            catch (Exception ex)
            {
                this.AddCollectionError(new string[] { "ListViews", ex.Message });
                DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "Enumarating Views", new string[] { ex.Message });
            }
            finally
            {
                this.xmlWriter.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Counts the top-level elements in a markup fragment.
        /// </summary>
        private static int CountMarkupElements(string markup)
        {
            // Wraps the fragment in a Root element, so markup with several top-level elements
            // parses as one document. "<A/><B/>text" gives 2, because text and other non-element
            // nodes are not counted, and an empty string gives 0. Malformed markup makes LoadXml
            // throw XmlException, which goes back to the caller.
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml("<Root>" + markup + "</Root>");
            int count = 0;
            foreach (XmlNode node in doc.DocumentElement.ChildNodes)
            {
                if (node.NodeType == XmlNodeType.Element)
                {
                    count++;
                }
            }
            return count;
        }

        /// <param name="workflowAssociations">SharePoint Workflow Association Collections</param>
        private bool CollectWorkflowAssociations(SPWorkflowAssociationCollection workflowAssociations)
        {
            // Writes a WorkflowAssociations element with one Workflow element per association,
            // following the same progress, per-item try and finally pattern as the other sections.
            // Item errors are added as collection errors under "ListWorkflows", and enumeration
            // errors are only logged. It always returns true.
            try
            {
                this.xmlWriter.WriteStartElement("WorkflowAssociations");
                int processed = 0;
                int remaining = 0;
                foreach (SPWorkflowAssociation workflowAssociation in workflowAssociations)
                {
                    // total and remaining work as in CollectViews: with 2 associations the
                    // statuses report 0 of 2 with 2 remaining, then 1 of 2 with 1 remaining.
                    int total = workflowAssociations.Count;
                    remaining = total - processed;
                    if (settings.Scope == "List")
                    {
                        if (settings.IsScheduledJob)
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting" + processed + "of " + workflowAssociations.Count + " Workflow Associations", Convert.ToUInt64(workflowAssociations.Count), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 72, Convert.ToInt32(settings.JobId), "List Workflow Associations");
                            SendProcessStatus(processStatus);
                        }
                        else
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting" + processed + "of " + workflowAssociations.Count + " Workflow Associations", Convert.ToUInt64(workflowAssociations.Count), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 72, Convert.ToInt32(settings.JobId), "List Workflow Associations");
                            SendProcessStatus(processStatus);
                        }
                    }
                    try
                    {
                        // Records the association being written in a field shared with the rest of
                        // the class. It keeps the last association once the loop ends.
                        currentWorkflowAssociation = workflowAssociation;
                        this.xmlWriter.WriteStartElement("Workflow");
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "AllowAsyncManualStart", workflowAssociation.AllowAsyncManualStart);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "AllowManualStart", workflowAssociation.AllowManual);
                        SPUser spUser = null;
                        try
                        {
                            // Author holds a numeric user ID. GetByID throws SPException when no
                            // site user has that ID, and the catch then drops only the Author
                            // element while the rest of the workflow is still written. Other
                            // exception types go to the per-item catch below.
                            spUser = spThisWeb.SiteUsers.GetByID(workflowAssociation.Author);
                        }
                        catch (SPException)
                        {
                            spUser = null;
                        }
                        if (spUser != null)
                        {
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Author", spUser.LoginName);
                        }
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "AutoCleanupDays", workflowAssociation.AutoCleanupDays);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "AutoStartOnItemChange", workflowAssociation.AutoStartChange);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "AutoStartOnItemCreate", workflowAssociation.AutoStartCreate);
                        // Reading BaseTemplate.Name throws when the association has no base
                        // template, which skips the remaining elements of this Workflow.
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "WorkflowTemplate", workflowAssociation.BaseTemplate.Name);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Description", workflowAssociation.Description);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "CompressInstanceData", workflowAssociation.CompressInstanceData);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ContentTypePushDown", "");
                        Infrastructure.XmlElementWriter.WriteElement<DateTime>(this.xmlWriter, "Created", workflowAssociation.Created);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "Enabled", workflowAssociation.Enabled);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "IsGloballyEnabled", workflowAssociation.GloballyEnabled);
                        Infrastructure.XmlElementWriter.WriteElement<Guid>(this.xmlWriter, "Id", workflowAssociation.Id);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "InstantiationUrl", workflowAssociation.InstantiationUrl);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "InternalName", workflowAssociation.InternalName);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "MarkedForDelete", workflowAssociation.MarkedForDelete);
                        Infrastructure.XmlElementWriter.WriteElement<DateTime>(this.xmlWriter, "Modified", workflowAssociation.Modified);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "WorkFlowName", workflowAssociation.Name);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "HistoryList", workflowAssociation.HistoryListTitle);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "TaskList", workflowAssociation.TaskListTitle);
                        // PermissionsManual is a flags value, so ToString lists each set
                        // permission name separated by commas.
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Permissions", workflowAssociation.PermissionsManual.ToString());
                    }
                    catch (Exception ex)
                    {
                        this.AddCollectionError(new string[] { "ListWorkflows", ex.Message });
                        DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "Collecting Workflows data", new string[] { ex.Message, ex.StackTrace });
                    }
                    finally
                    {
                        this.xmlWriter.WriteEndElement();
                        processed++;
                    }
                }
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "Enumarating Views", new string[] { ex.Message });
            }
            finally
            {
                this.xmlWriter.WriteEndElement();
            }
            return true;
        }




        /// <param name="eventReceivers">Sharepoint EventReceiver Collections</param>
        private bool CollectEventReceivers(SPEventReceiverDefinitionCollection eventReceivers)
        {
            // Writes an EventReceivers element with one EventReceiver element per receiver
            // definition, using the same progress, try and finally pattern as the other sections.
            // Failures are recorded under the tag "EventRecievers" both per item and for the
            // enumeration, and the method always returns true.
            try
            {
                this.xmlWriter.WriteStartElement("EventReceivers");
                int processed = 0;
                int remaining = 0;
                foreach (SPEventReceiverDefinition eventReceiver in eventReceivers)
                {
                    int total = eventReceivers.Count;
                    remaining = total - processed;
                    if (settings.Scope == "List")
                    {
                        if (settings.IsScheduledJob)
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting " + processed + " of " + eventReceivers.Count + " Event Receivers", Convert.ToUInt64(eventReceivers.Count), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 42, Convert.ToInt32(settings.JobId), "Event Receivers");
                            SendProcessStatus(processStatus);
                        }
                        else
                        {
                            // The scheduled and on-demand branches differ only in the spacing of
                            // the status message.
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting" + processed + "of " + eventReceivers.Count + " Event Receivers", Convert.ToUInt64(eventReceivers.Count), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 42, Convert.ToInt32(settings.JobId), "Event Receivers");
                            SendProcessStatus(processStatus);
                        }
                    }
                    try
                    {
                        // Records the receiver being written in a shared field, which keeps the
                        // last receiver once the loop ends.
                        currentEventReceiver = eventReceiver;
                        this.xmlWriter.WriteStartElement("EventReceiver");
                        Infrastructure.XmlElementWriter.WriteElement<Guid>(this.xmlWriter, "Id", eventReceiver.Id);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Name", eventReceiver.Name);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ContextItemUrl", eventReceiver.ContextItemUrl);
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "Credential", eventReceiver.Credential);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Data", eventReceiver.Data);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Filter", eventReceiver.Filter);
                        Infrastructure.XmlElementWriter.WriteElement<SPEventHostType>(this.xmlWriter, "HostType", eventReceiver.HostType);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Synchronization", "");
                        Infrastructure.XmlElementWriter.WriteElement<SPEventReceiverType>(this.xmlWriter, "Type", eventReceiver.Type);
                        // The Url element comes from this class's Url property rather than from
                        // the receiver.
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Url", Url);
                    }
                    catch (Exception ex)
                    {
                        this.AddCollectionError(new string[] { "EventRecievers", ex.Message });
                        DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "Collecting EventReceiver data", new string[] { ex.Message });
                    }
                    finally
                    {
                        this.xmlWriter.WriteEndElement();
                        processed++;
                    }
                }
            }
            catch (Exception ex)
            {
                this.AddCollectionError(new string[] { "EventRecievers", ex.Message });
                DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "Enumarating EventReceivers", new string[] { ex.Message });
            }
            finally
            {
                this.xmlWriter.WriteEndElement();
            }
            return true;
        }

        #endregion Audit Writing

        #region Field collection

        private void CollectField(FieldExporter fieldExporter, SPField field)
        {
            try
            {
                // FieldExporter writes the field's elements into the same writer inside the Fields
                // element that OnCollect opened. Catching here lets OnCollect's loop go on with
                // the next field after one fails.
                fieldExporter.ExportField(field, this.xmlWriter);
            }
            catch (Exception ex)
            {
                // Field failures are recorded under "ListFields", so a report can show partial
                // field output next to its errors.
                this.AddCollectionError(new string[] { "ListFields", ex.Message });
                DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "ListColumns", new string[] { ex.Message });
            }
        }

        #endregion Field collection

        /// <param name="contentTypes">Sharepoint ContentType Collections</param>
        /// <param name="SyntexContentTypeReport">Whether the column references of each content type are written</param>
        private bool CollectContentTypes(SPContentTypeCollection contentTypes, bool SyntexContentTypeReport)
        {
            // Writes a ContentTypes element with one ContentType element per content type. The
            // flag adds a ColumnReferences element listing field titles, and the flag's value is
            // also written into each item. Item errors are recorded under "ListContentType",
            // enumeration errors are only logged, and the method always returns true.
            try
            {
                this.xmlWriter.WriteStartElement("ContentTypes");
                int processed = 0;
                int remaining = 0;
                foreach (SPContentType contentType in contentTypes)
                {
                    // total and remaining follow the same per-pass calculation as in CollectViews,
                    // and the status is sent before the content type is written.
                    int total = contentTypes.Count;
                    remaining = total - processed;
                    if (settings.Scope == "List")
                    {
                        if (settings.IsScheduledJob)
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting " + processed + " of " + contentTypes.Count + " Content Types", Convert.ToUInt64(contentTypes.Count), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 32, Convert.ToInt32(settings.JobId), "List Content Types");
                            SendProcessStatus(processStatus);
                        }
                        else
                        {
                            processStatus = new ProcessStatusInfo(settings.IsScheduledJob, settings.SiteCollectionUrl, "Collecting " + processed + " of " + contentTypes.Count + " Content Types", Convert.ToUInt64(contentTypes.Count), Convert.ToUInt64(processed), Convert.ToUInt64(remaining), listStartTime, 32, Convert.ToInt32(settings.JobId), "List Content Types");
                            SendProcessStatus(processStatus);
                        }
                    }
                    try
                    {
                        // Records the content type being written in a shared field, which keeps
                        // the last one once the loop ends.
                        currentContentType = contentType;
                        this.xmlWriter.WriteStartElement("ContentType");
                        // Writes the flag's text as "True" or "False", so readers can tell which
                        // variant of the report produced this element.
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "IsContentTypeReport", SyntexContentTypeReport.ToString());
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Description", contentType.Description);

                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DescriptionResource", "");

                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DisplayFormTemplateName", contentType.DisplayFormTemplateName);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DisplayFormUrl", contentType.DisplayFormUrl);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DocumentTemplate", contentType.DocumentTemplate);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "DocumentTemplateUrl", contentType.DocumentTemplateUrl);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "EditFormTemplateName", contentType.EditFormTemplateName);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "EditFormUrl", contentType.EditFormUrl);
                        // The event receiver, field link and workflow association counts fall back
                        // to 0 when the collection is null.
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "EventReceivers", (contentType.EventReceivers == null) ? 0 : contentType.EventReceivers.Count);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "FeatureId", "");
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "FieldLinksCount", (contentType.FieldLinks == null) ? 0 : contentType.FieldLinks.Count);

                        string fieldTitles = string.Empty;
                        // Field titles are joined with the trailing comma kept: Title and Created
                        // give "Title,Created,". A content type with no fields gives an empty
                        // ColumnReferences element.
                        if (SyntexContentTypeReport)
                        {
                            foreach (SPField field in contentType.Fields)
                            {
                                fieldTitles = fieldTitles + field.Title + ",";
                            }
                            Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ColumnReferences", fieldTitles);
                        }
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Group", contentType.Group);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "Hidden", contentType.Hidden);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Id", contentType.Id.ToString());
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "JSLink", JSLink);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "MobileDisplayFormUrl", "");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "MobileEditFormUrl", "");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "MobileNewFormUrl", "");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Name", contentType.Name);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "NameResource", "");
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "NewDocumentControl", contentType.NewDocumentControl);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "NewFormTemplateName", contentType.NewFormTemplateName);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "NewFormUrl", contentType.NewFormUrl);

                        // If Parent or ParentWeb cannot be read, the exception skips the remaining
                        // elements of this ContentType, and the finally block still ends it.
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Parent", contentType.Parent.Name);
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ParentWeb", contentType.ParentWeb.Url);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "ReadOnly", contentType.ReadOnly);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "RequireClientRenderingOnNew", contentType.RequireClientRenderingOnNew);
                        // ResourceFolder is written through ToString of the folder object, so the
                        // text depends on that type's string form.
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "ResourceFolder", contentType.ResourceFolder.ToString());
                        Infrastructure.XmlElementWriter.WriteElement<string>(this.xmlWriter, "Scope", contentType.Scope);
                        Infrastructure.XmlElementWriter.WriteElement<bool>(this.xmlWriter, "Sealed", contentType.Sealed);
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "Version", contentType.Version);
                        Infrastructure.XmlElementWriter.WriteElement<int>(this.xmlWriter, "WorkflowAssociationsCount", (contentType.WorkflowAssociations == null) ? 0 : contentType.WorkflowAssociations.Count);
                    }
                    catch (Exception ex)
                    {
                        this.AddCollectionError(new string[] { "ListContentType", ex.Message });
                        DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "Collecting ContentType data", new string[] { ex.Message });
                    }
                    finally
                    {
                        this.xmlWriter.WriteEndElement();
                        processed++;
                    }
                }
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.Instance().Write("ListDataCollector", "Enumarating ContentType data", new string[] { ex.Message });
            }
            finally
            {
                // Ends ContentTypes even after an enumeration failure, keeping the List element
                // well nested for the sections that follow.
                this.xmlWriter.WriteEndElement();
            }
            return true;
        }

        #endregion Methods
    }
}
