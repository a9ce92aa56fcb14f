/*
 * Turns an XML export, read through an XPathNavigator, into lists of list-template, web-template
 * and group model objects. Each Parse method first selects every key node (InternalName, Title or
 * group ID). For each key it queries the whole document again, using a predicate built from the
 * key's text, and reads the remaining child elements into one model object. The Parse methods
 * share no state: each builds and returns its own list, and on any exception it logs the innermost
 * message and returns the items collected so far. GetValue is a separate helper that runs one
 * XPath query against a standalone copy of a navigator's XML and returns the matched text or an
 * empty string.
 */
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.XPath;

namespace DCy4H
{
    partial class XmlDataCollector : Pelvera.SPInsight.Core.IDataCollector
    {
        #region Private Methods


        /// <summary>
        /// This method is used to parse list element and return entities
        /// </summary>
        private List<AllListTemplate> ParseAllListTemplates(XPathNavigator nav)
        {
            // The list is created before the try, so the caller always gets a list back, possibly
            // empty or cut short, even when parsing fails part way.
            var Data = new List<AllListTemplate>();
            try
            {
                // Every InternalName under any Listtemplate element anywhere in the document
                // drives one loop pass; with no such nodes the loop is skipped and an empty list
                // is returned.
                XPathNodeIterator over = nav.Select("//Listtemplate/InternalName");
                AllListTemplate e;

                // Concatenating outer into an XPath string inserts the node's text, because
                // XPathNavigator.ToString returns its Value; for a key of Announcements the lookup
                // becomes //Listtemplate[InternalName='Announcements']/Name.
                foreach (XPathNavigator outer in over)
                {
                    e = new AllListTemplate();
                    e.AllowFolderCreation = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/AllowFolderCreation");
                    // These four values come from the first match anywhere in the document, not
                    // from the template element, so every template in the result carries the same
                    // site, site collection and job values.
                    e.SiteUrl = nav.GetValue("//SiteUrl");
                    e.SiteCollectionUrl = nav.GetValue("//SiteCollectionUrl");
                    e.SiteCollectionID = nav.GetValue("//SiteCollectionID");
                    // Convert.ToInt32 gives 0 for a null string but throws on non-numeric text,
                    // and that exception ends the whole loop through the catch below.
                    e.JobId = Convert.ToInt32(nav.GetValue("//JID"));
                    e.BaseType = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/BaseType");
                    e.CategoryType = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/CategoryType");
                    e.DocumentTemplate = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/DocumentTemplate");
                    e.EditPage = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/EditPage");
                    // The Guid constructor throws on text that is not a GUID; the loop stops
                    // there, so templates after the failing one are dropped while those already
                    // added stay in Data.
                    e.FeatureID = new Guid(nav.GetValue("//Listtemplate[InternalName='" + outer + "']/FeatureID"));
                    e.Hidden = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/Hidden");
                    e.ImageUrl = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/ImageUrl");
                    e.InternalName = outer.Value;
                    // Convert.ToBoolean accepts only true or false text, ignoring case, and turns
                    // null into false; any other text throws and ends the loop.
                    e.IsCustomTemplate = Convert.ToBoolean(nav.GetValue("//Listtemplate[InternalName='" + outer + "']/IsCustomTemplate"));
                    e.Name = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/Name");
                    e.NewPage = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/NewPage");
                    e.OnQuickLaunch = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/OnQuickLaunch");
                    e.Type = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/Type");
                    e.Unique = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/Unique");
                    Data.Add(e);
                }
            }
            catch (Exception ex)
            {
                // The inner exception's message is logged when there is one, otherwise the
                // exception's own; execution then falls through and returns whatever was added
                // before the failure.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetSiteListTemplates", (ex.InnerException ?? ex).Message);
            }
            return Data;
        }

        /// <summary>
        /// This method is used to parse list element and return entities
        /// </summary>
        private List<ListTemplate> ParseListTemplates(XPathNavigator nav)
        {
            var Data = new List<ListTemplate>();
            try
            {
                XPathNodeIterator over = nav.Select("//Listtemplate/InternalName");
                ListTemplate e;

                foreach (XPathNavigator outer in over)
                {
                    // The same per-key lookups as ParseAllListTemplates, without the site, site
                    // collection and job fields; the Guid and Boolean conversions can stop the
                    // loop in the same way.
                    e = new ListTemplate();
                    e.AllowFolderCreation = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/AllowFolderCreation");
                    e.BaseType = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/BaseType");
                    e.CategoryType = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/CategoryType");
                    e.DocumentTemplate = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/DocumentTemplate");
                    e.EditPage = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/EditPage");
                    e.FeatureID = new Guid(nav.GetValue("//Listtemplate[InternalName='" + outer + "']/FeatureID"));
                    e.Hidden = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/Hidden");
                    e.ImageUrl = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/ImageUrl");
                    e.InternalName = outer.Value;
                    e.IsCustomTemplate = Convert.ToBoolean(nav.GetValue("//Listtemplate[InternalName='" + outer + "']/IsCustomTemplate"));
                    e.Name = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/Name");
                    e.NewPage = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/NewPage");
                    e.OnQuickLaunch = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/OnQuickLaunch");
                    e.Type = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/Type");
                    e.Unique = nav.GetValue("//Listtemplate[InternalName='" + outer + "']/Unique");
                    Data.Add(e);
                }
            }
            catch (Exception ex)
            {
                // After logging, the list is returned as it stood when the exception was thrown.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetListTemplates", (ex.InnerException ?? ex).Message);
            }
            return Data;
        }

        /// <summary>
        /// This method is used to parse web template element and return entities
        /// </summary>
        private List<WebTemplate> ParseWebTemplates(XPathNavigator nav)
        {
            var Data = new List<WebTemplate>();
            try
            {
                // Web templates are keyed by Title, so each predicate below compares the Title
                // child of a WebTemplates element with the current key's text.
                XPathNodeIterator over = nav.Select("//WebTemplates/Title");
                WebTemplate e;

                foreach (XPathNavigator outer in over)
                {
                    e = new WebTemplate();
                    e.AllowGlobalFeaturesAssociation = nav.GetValue("//WebTemplates[Title='" + outer + "']/AllowGlobalFeaturesAssociation");
                    e.CompatibilityLevel = nav.GetValue("//WebTemplates[Title='" + outer + "']/CompatibilityLevel");
                    e.DisplayCategory = nav.GetValue("//WebTemplates[Title='" + outer + "']/DisplayCategory");
                    e.FileterCategory = nav.GetValue("//WebTemplates[Title='" + outer + "']/FileterCategory");
                    // ID and IsHidden are the only converted fields in this object, and either
                    // conversion can throw and end the loop. The others stay as raw text,
                    // including IsCustomTemplate, which the list-template parsers convert to bool.
                    e.ID = Convert.ToInt32(nav.GetValue("//WebTemplates[Title='" + outer + "']/ID"));
                    e.ImageUrl = nav.GetValue("//WebTemplates[Title='" + outer + "']/ImageUrl");
                    e.IsCustomTemplate = nav.GetValue("//WebTemplates[Title='" + outer + "']/IsCustomTemplate");
                    e.IsFarmWideTemplate = nav.GetValue("//WebTemplates[Title='" + outer + "']/IsFarmWideTemplate");
                    e.IsHidden = Convert.ToBoolean(nav.GetValue("//WebTemplates[Title='" + outer + "']/IsHidden"));
                    e.IsRootWebonly = nav.GetValue("//WebTemplates[Title='" + outer + "']/IsRootWebonly");
                    e.IssubwebOnly = nav.GetValue("//WebTemplates[Title='" + outer + "']/IssubwebOnly");
                    e.LCID = nav.GetValue("//WebTemplates[Title='" + outer + "']/LCID");
                    e.Name = nav.GetValue("//WebTemplates[Title='" + outer + "']/Name");
                    e.SupportsMultipleUI = nav.GetValue("//WebTemplates[Title='" + outer + "']/SupportsMultipleUI");
                    // The key text itself becomes Title, so no second lookup is needed for it.
                    e.Title = outer.Value;
                    e.UserLicensingId = nav.GetValue("//WebTemplates[Title='" + outer + "']/UserLicensingId");
                    e.VisibilityFeatureDependencyId = nav.GetValue("//WebTemplates[Title='" + outer + "']/VisibilityFeatureDependencyId");
                    Data.Add(e);
                }
            }
            catch (Exception ex)
            {
                // As in the other parsers, a failure leaves earlier web templates in the returned
                // list.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetWebTemplates", (ex.InnerException ?? ex).Message);
            }
            return Data;
        }


        /// <summary>
        /// This method is used to parse group element and return entities
        /// </summary>
        private List<Group> ParseGroups(XPathNavigator nav)
        {
            var Data = new List<Group>();
            try
            {
                // The keys are group IDs, and only Group elements that sit directly inside a
                // Groups element are read.
                XPathNodeIterator over = nav.Select("//Groups/Group/ID");
                Group e;

                foreach (XPathNavigator outer in over)
                {
                    e = new Group();
                    e.AllowMembersEditMembership = nav.GetValue("//Groups/Group[ID='" + outer + "']/AllowMembersEditMembership");
                    e.AllowRequestToJoinLeave = nav.GetValue("//Groups/Group[ID='" + outer + "']/AllowRequestToJoinLeave");
                    e.AutoAcceptRequestToJoinLeave = nav.GetValue("//Groups/Group[ID='" + outer + "']/AutoAcceptRequestToJoinLeave");
                    e.CanCurrentUserEditMembership = nav.GetValue("//Groups/Group[ID='" + outer + "']/CanCurrentUserEditMembership");
                    e.CanCurrentUserManageGroup = nav.GetValue("//Groups/Group[ID='" + outer + "']/CanCurrentUserManageGroup");
                    e.CanCurrentUserViewMembership = nav.GetValue("//Groups/Group[ID='" + outer + "']/CanCurrentUserViewMembership");
                    e.ContainsCurrentUser = nav.GetValue("//Groups/Group[ID='" + outer + "']/ContainsCurrentUser");
                    e.Description = nav.GetValue("//Groups/Group[ID='" + outer + "']/Description");
                    e.DistributionGroupAlias = nav.GetValue("//Groups/Group[ID='" + outer + "']/DistributionGroupAlias");
                    e.DistributionGroupEmail = nav.GetValue("//Groups/Group[ID='" + outer + "']/DistributionGroupEmail");
                    e.DistributionGroupErrorMessage = nav.GetValue("//Groups/Group[ID='" + outer + "']/DistributionGroupEmail");
                    e.ExplicitlyContainsCurrentUser = nav.GetValue("//Groups/Group[ID='" + outer + "']/ExplicitlyContainsCurrentUser");
                    // ID is stored as the raw key text, not converted to a number, so no ID value
                    // can stop this loop.
                    e.ID = outer.Value;
                    e.IsHiddenInUI = nav.GetValue("//Groups/Group[ID='" + outer + "']/IsHiddenInUI");
                    e.LoginName = nav.GetValue("//Groups/Group[ID='" + outer + "']/LoginName");
                    e.Name = nav.GetValue("//Groups/Group[ID='" + outer + "']/Name");
                    e.OnlyAllowMembersViewMembership = nav.GetValue("//Groups/Group[ID='" + outer + "']/OnlyAllowMembersViewMembership");
                    e.Owner = nav.GetValue("//Groups/Group[ID='" + outer + "']/Owner");
                    e.ParentWeb = nav.GetValue("//Groups/Group[ID='" + outer + "']/ParentWeb");
                    e.RequestToJoinLeaveEmailSetting = nav.GetValue("//Groups/Group[ID='" + outer + "']/RequestToJoinLeaveEmailSetting");
                    e.Users = nav.GetValue("//Groups/Group[ID='" + outer + "']/Users");
                    Data.Add(e);
                }
            }
            catch (Exception ex)
            {
                // On failure, the groups read so far are returned after logging.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetGroups", (ex.InnerException ?? ex).Message);
            }
            return Data;
        }

        /// <summary>
        /// This method is used to extract value from xml using xpath queries.
        /// </summary>
        /// <returns>value</returns>
        public string GetValue(XPathNavigator nav, string elementName)
        {
            // Starts empty, so a missing node or any failure yields an empty string rather than
            // null.
            string result = string.Empty;
            try
            {
                // Serializes the navigator's current node (the whole document when it sits at the
                // root) as ASCII and parses it again. The query then runs against a separate copy
                // whose root holds only that node's subtree: positioned on <a><b>x</b></a>, the
                // path /a/b returns x.
                byte[] InputStreamByte = System.Text.Encoding.ASCII.GetBytes(nav.OuterXml);
                /* XML converted into Stream. This stream is used to create XPathnavigator */
                using (MemoryStream s = new MemoryStream(InputStreamByte))
                {
                    // If the serialized text cannot be parsed again, the XmlException goes to the
                    // outer handler, which logs it with the XPath and returns the empty default.
                    XPathDocument doc = new XPathDocument(s);

                    string val = string.Empty;
                    /* Creating XPathNavigator for the given xml data */
                    XPathNavigator iterator = doc.CreateNavigator();

                    // SelectSingleNode returns null when nothing matches, and reading Value on
                    // null throws. That exception, or one from an invalid XPath expression, lands
                    // in this catch and leaves the result empty without logging.
                    try
                    {
                        /* Value is fetched for the given xpath. */
                        val = iterator.SelectSingleNode(elementName).Value;
                    }
                    catch (Exception)
                    {
                        val = null;
                    }

                    // Only a real value replaces the empty default, so callers never receive null
                    // from this method.
                    if (val != null)
                    {
                        result = val;
                    }

                    s.Flush();
                    s.Close();
                }
            }
            catch (Exception ex)
            {
                // Unlike the inner catch, this handler logs, and it includes the XPath that was
                // being evaluated.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("XPathDocumentExtension", "GetValue", elementName, (ex.InnerException ?? ex).Message);
            }

            return result;
        }
        #endregion

        /// <summary>
        /// Empty: nothing in this part of the class holds resources, so a call has no effect.
        /// </summary>
        public void Dispose()
        {
        }
    }
}
