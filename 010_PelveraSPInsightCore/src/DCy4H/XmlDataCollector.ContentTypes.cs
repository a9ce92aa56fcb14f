/*
 * Turns a job's XML input into row objects for content types and fields, using XPath queries that
 * all start at the document root. Each method selects an identifying node (a content type Id or a
 * field Name). For every match it queries the document again with a predicate on that value to
 * fill one property at a time of a new model object. GetSiteContentTypeReport keeps only content
 * types whose IsContentTypeReport value is true and adds site and job values to each row.
 * GetWebContentType takes every content type without those values, and GetFields adds site and job
 * values to every field. All three catch any exception, log it and return the rows built before
 * the failure.
 */
namespace DCy4H
{
    using System;
    using System.Collections.Generic;
    using System.Xml.XPath;
    using System.Xml.Linq;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.Windows.Application.Logging;

    internal partial class XmlDataCollector : IDataCollector
    {
        /// <summary>
        /// This method collects Site Content Type details of site.
        /// </summary>
        /// <param name="navigator">XML navigator representing input of current task.</param>
        /// <returns>List of Site Content Type which is added to current job output database.</returns>
        public List<SiteContentTypeReport> GetSiteContentTypeReport(XPathNavigator navigator)
        {
            // The list is created before the try, so the method returns a non-null list in every
            // case. After an exception it holds only the rows added before the failure.
            List<SiteContentTypeReport> lstcontenttpereport = new List<SiteContentTypeReport>();
            try
            {
                // The leading // starts the search at the document root, so the navigator's
                // current position does not limit which ContentType elements are found. The Id
                // nodes come back in document order.
                XPathNodeIterator contenttypenavigatorlist = navigator.Select("//ContentType/Id");
                foreach (XPathNavigator contenttpereport in contenttypenavigatorlist)
                {
                    // Joining the Id navigator into the string calls its ToString, which yields
                    // the node's text, so the predicate picks the ContentType whose Id child has
                    // that text. Convert.ToBoolean turns a null string into false and accepts
                    // "true" or "false" in any letter case. Any other text throws FormatException,
                    // which ends the whole loop through the catch below instead of skipping just
                    // this content type.
                    if (Convert.ToBoolean(navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/IsContentTypeReport")) == true)
                    {
                       
                            var ColumnReference = string.Empty;

                            ColumnReference = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/ColumnReferences");
                            // Only one trailing comma is removed. "Title,Author," has its last
                            // comma at index 12, and Remove(12) gives "Title,Author". "a,,"
                            // becomes "a,", and an empty string stays empty because EndsWith is
                            // false.
                            if (ColumnReference.EndsWith(","))
                            {
                                var index = ColumnReference.LastIndexOf(',');
                                ColumnReference = ColumnReference.Remove(index);
                            }

                            SiteContentTypeReport sContenttypereport = new SiteContentTypeReport();

                            // These four values use the same document-wide expressions for every
                            // row and link each content type row to its site and job.
                            sContenttypereport.SiteUrl = navigator.GetValue("//SiteUrl");
                            sContenttypereport.SiteCollectionUrl = navigator.GetValue("//SiteCollectionUrl");
                            sContenttypereport.SiteCollectionID = navigator.GetValue("//SiteCollectionID");
                            // Convert.ToInt32 turns a null string into 0. Non-numeric text throws
                            // FormatException, which aborts the loop and returns only the rows
                            // already added.
                            sContenttypereport.JobId = Convert.ToInt32(navigator.GetValue("//JID"));

                            // Each property is a separate root-wide query for the ContentType with
                            // this Id. If two ContentType elements share an Id, the predicate
                            // matches both of them.
                            sContenttypereport.Description = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Description");
                            sContenttypereport.DescriptionResource = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/DescriptionResource");
                            sContenttypereport.DisplayFormTemplateName = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/DisplayFormTemplateName");
                            sContenttypereport.DisplayFormUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/DisplayFormUrl");
                            sContenttypereport.DocumentTemplate = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/DocumentTemplate");
                            sContenttypereport.DocumentTemplateUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/DocumentTemplateUrl");
                            sContenttypereport.EditFormTemplateName = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/EditFormTemplateName");
                            sContenttypereport.EditFormUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/EditFormUrl");
                            sContenttypereport.EventReceivers = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/EventReceivers");
                            sContenttypereport.FeatureId = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/FeatureId");
                            sContenttypereport.FieldLinksCount = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/FieldLinksCount");
                            sContenttypereport.Hidden = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Hidden");
                            // This is the comma-trimmed text from above, not a fresh lookup.
                            sContenttypereport.ColumnReferences = ColumnReference;
                            // Id is copied from the iterated node itself; every other value is
                            // looked up through it.
                            sContenttypereport.Id = contenttpereport.Value;
                            sContenttypereport.JSLink = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/JSLink");
                            sContenttypereport.MobileEditFormUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/MobileEditFormUrl");
                            sContenttypereport.MobileDisplayFormUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/MobileDisplayFormUrl");
                            sContenttypereport.MobileNewFormUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/MobileNewFormUrl");
                            sContenttypereport.Name = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Name");
                            sContenttypereport.NameResource = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/NameResource");
                            sContenttypereport.NewDocumentControl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/NewDocumentControl");
                            sContenttypereport.NewFormTemplateName = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/NewFormTemplateName");
                            sContenttypereport.NewFormUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/NewFormUrl");

                            sContenttypereport.Parent = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Parent");
                            sContenttypereport.ParentWeb = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/ParentWeb");
                            sContenttypereport.ReadOnly = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/ReadOnly");
                            sContenttypereport.RequireClientRenderingOnNew = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/RequireClientRenderingOnNew");
                            sContenttypereport.ResourceFolder = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/ResourceFolder");
                            sContenttypereport.ResourceFolder = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/ResourceFolder");
                            sContenttypereport.Scope = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Scope");
                            sContenttypereport.Sealed = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Sealed");
                            sContenttypereport.Version = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Version");
                            sContenttypereport.WorkflowAssociationsCount = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/WorkflowAssociationsCount");
                            // Rows are added only for content types that passed the
                            // IsContentTypeReport test, so the list can be shorter than the number
                            // of Id nodes.
                            lstcontenttpereport.Add(sContenttypereport);
                      
                    }
                }
            }
            catch (Exception ex)
            {
                // The log entry uses the inner exception's message when there is one and the
                // exception's own message otherwise. Only the message is passed, not the stack
                // trace.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetSiteContentTypeReport", (ex.InnerException ?? ex).Message);
            }
            return lstcontenttpereport;
        }

         /// <summary>
         /// Builds one SiteContentType for every ContentType Id in the document. There is no
         /// IsContentTypeReport filter and no site, job or ColumnReferences values, but the per-Id
         /// predicate lookups match those in GetSiteContentTypeReport.
         /// </summary>
         private List<SiteContentType> GetWebContentType(XPathNavigator navigator)
        {
            List<SiteContentType> lstSiteContenttpe = new List<SiteContentType>();
            try
            {
                // This is the same root-wide Id selection as in GetSiteContentTypeReport. Input
                // with no ContentType/Id nodes skips the loop and returns an empty list.
                XPathNodeIterator contenttypenavigatorlist = navigator.Select("//ContentType/Id");
                foreach (XPathNavigator contenttpereport in contenttypenavigatorlist)
                {
                    // A new object is made for each Id, so the list gets exactly one entry per
                    // selected Id node unless an exception stops the loop early.
                    SiteContentType contentType = new SiteContentType();

                    contentType.Description = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Description");
                    contentType.DescriptionResource = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/DescriptionResource");
                    contentType.DisplayFormTemplateName = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/DisplayFormTemplateName");
                    contentType.DisplayFormUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/DisplayFormUrl");
                    contentType.DocumentTemplate = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/DocumentTemplate");
                    contentType.DocumentTemplateUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/DocumentTemplateUrl");
                    contentType.EditFormTemplateName = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/EditFormTemplateName");
                    contentType.EditFormUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/EditFormUrl");
                    contentType.EventReceivers = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/EventReceivers");
                    contentType.FeatureId = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/FeatureId");
                    contentType.FieldLinksCount = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/FieldLinksCount");
                    contentType.Hidden = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Hidden");
                    // As in the report method, Id comes from the iterated node rather than from a
                    // predicate lookup.
                    contentType.Id = contenttpereport.Value;
                    contentType.JSLink = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/JSLink");
                    contentType.MobileEditFormUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/MobileEditFormUrl");
                    contentType.MobileDisplayFormUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/MobileDisplayFormUrl");
                    contentType.MobileNewFormUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/MobileNewFormUrl");
                    contentType.Name = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Name");
                    contentType.NameResource = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/NameResource");
                    contentType.NewDocumentControl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/NewDocumentControl");
                    contentType.NewFormTemplateName = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/NewFormTemplateName");
                    contentType.NewFormUrl = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/NewFormUrl");

                    // Parent and ParentWeb are copied as plain text from the XML, like every other
                    // property here; no object lookup is made.
                    contentType.Parent = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Parent");
                    contentType.ParentWeb = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/ParentWeb");
                    contentType.ReadOnly = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/ReadOnly");
                    contentType.RequireClientRenderingOnNew = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/RequireClientRenderingOnNew");
                    contentType.ResourceFolder = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/ResourceFolder");
                    contentType.ResourceFolder = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/ResourceFolder");
                    contentType.Scope = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Scope");
                    contentType.Sealed = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Sealed");
                    contentType.Version = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/Version");
                    contentType.WorkflowAssociationsCount = navigator.GetValue("//ContentType[Id='" + contenttpereport + "']/WorkflowAssociationsCount");

                    // Nothing in this loop parses text, so the exceptions caught below can only
                    // come from the lookups themselves.
                    lstSiteContenttpe.Add(contentType);

                }
            }
            catch (Exception ex)
            {
                // Failures are logged under this method's name, with the inner exception's message
                // when there is one.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetWebContentType", (ex.InnerException ?? ex).Message);
            }
            // Returns the rows collected so far, which is an empty list if the first lookup
            // failed.
            return lstSiteContenttpe;
        }

         /// <summary>
         /// Produces one ListColumn per Field/Name node anywhere in the document. Each one is
         /// filled from the Field element whose Name matches, plus the document's site and job
         /// values.
         /// </summary>
         private List<ListColumn> GetFields(XPathNavigator navigator)
        {
            List<ListColumn> lstFlds = new List<ListColumn>();
            try
            {
                // Fields are keyed by their Name child rather than an Id. Every later lookup for
                // this field is matched by that text.
                XPathNodeIterator fieldnavigatorlist = navigator.Select("//Field/Name");

                foreach (XPathNavigator fieldnames in fieldnavigatorlist)
                {
                    ListColumn listcolumns = new ListColumn();
                    // Name is taken directly from the iterated node. If two Field elements share a
                    // Name, the later predicates match both of them.
                    listcolumns.Name = fieldnames.Value;

                    listcolumns.SiteUrl = navigator.GetValue("//SiteUrl");
                    listcolumns.SiteCollectionUrl = navigator.GetValue("//SiteCollectionUrl");
                    listcolumns.SiteCollectionID = navigator.GetValue("//SiteCollectionID");
                    // The job id is parsed again for every field. Text that is not a number throws
                    // inside the loop, and the method returns only the fields added before it.
                    listcolumns.JobId = Convert.ToInt32(navigator.GetValue("//JID"));

                    // As above, the field name goes into the predicate as an XPath string literal.
                    var nameLiteral = XPathLiteral(fieldnames.Value);
                    // Each property is its own root-wide query, so the work grows with the number
                    // of fields times the number of properties read.
                    listcolumns.InternalName = navigator.GetValue("//Field[Name=" + nameLiteral + "]/InternalName");
                    listcolumns.AllowDeletion = navigator.GetValue("//Field[Name=" + nameLiteral + "]/AllowDeletion");
                    listcolumns.CalloutMenu = navigator.GetValue("//Field[Name=" + nameLiteral + "]/CalloutMenu");
                    listcolumns.CalloutMenuAllowed = navigator.GetValue("//Field[Name=" + nameLiteral + "]/CalloutMenuAllowed");
                    listcolumns.CanBeDeleted = navigator.GetValue("//Field[Name=" + nameLiteral + "]/CanBeDeleted");
                    listcolumns.DisplayedInEditForm = navigator.GetValue("//Field[Name=" + nameLiteral + "]/DisplayedInEditForm");
                    listcolumns.IsHiddenThroughUserInterface = navigator.GetValue("//Field[Name=" + nameLiteral + "]/IsHiddenThroughUserInterface");
                    listcolumns.IsDefaultListField = navigator.GetValue("//Field[Name=" + nameLiteral + "]/IsDefaultListField");
                    listcolumns.DefaultValue = navigator.GetValue("//Field[Name=" + nameLiteral + "]/DefaultValue");
                    listcolumns.Description = navigator.GetValue("//Field[Name=" + nameLiteral + "]/Description");
                    listcolumns.DirectionOfReadingOrder = navigator.GetValue("//Field[Name=" + nameLiteral + "]/DirectionOfReadingOrder");
                    listcolumns.DisplaySize = navigator.GetValue("//Field[Name=" + nameLiteral + "]/DisplaySize");
                    listcolumns.EnforceUniqueValues = navigator.GetValue("//Field[Name=" + nameLiteral + "]/EnforceUniqueValues");
                    listcolumns.EntityPropertyName = navigator.GetValue("//Field[Name=" + nameLiteral + "]/EntityPropertyName");
                    listcolumns.FieldTypeDefinition = navigator.GetValue("//Field[Name=" + nameLiteral + "]/FieldTypeDefinition");
                    listcolumns.FieldValueType = navigator.GetValue("//Field[Name=" + nameLiteral + "]/FieldValueType");
                    listcolumns.IsFilterable = navigator.GetValue("//Field[Name=" + nameLiteral + "]/IsFilterable");
                    listcolumns.FilterableNoRecurrence = navigator.GetValue("//Field[Name=" + nameLiteral + "]/FilterableNoRecurrence");
                    listcolumns.Group = navigator.GetValue("//Field[Name=" + nameLiteral + "]/Group");
                    listcolumns.IsDerivedFromBaseType = navigator.GetValue("//Field[Name=" + nameLiteral + "]/IsDerivedFromBaseType");
                    listcolumns.Hidden = navigator.GetValue("//Field[Name=" + nameLiteral + "]/Hidden");
                    // Unlike the content type methods, Id here is read from the element through
                    // the Name predicate and is not the iteration key.
                    listcolumns.Id = navigator.GetValue("//Field[Name=" + nameLiteral + "]/Id");
                    listcolumns.IsIndexable = navigator.GetValue("//Field[Name=" + nameLiteral + "]/IsIndexable");
                    listcolumns.IsIndexed = navigator.GetValue("//Field[Name=" + nameLiteral + "]/IsIndexed");
                    listcolumns.ListItemMenu = navigator.GetValue("//Field[Name=" + nameLiteral + "]/ListItemMenu");
                    listcolumns.FieldCrawlBySearchEngine = navigator.GetValue("//Field[Name=" + nameLiteral + "]/FieldCrawlBySearchEngine");
                    listcolumns.ParentList = navigator.GetValue("//Field[Name=" + nameLiteral + "]/ParentList");
                    listcolumns.IsReadOnlyField = navigator.GetValue("//Field[Name=" + nameLiteral + "]/IsReadOnlyField");
                    listcolumns.IsFieldRequiredValue = navigator.GetValue("//Field[Name=" + nameLiteral + "]/IsFieldRequiredValue");
                    listcolumns.Scope = navigator.GetValue("//Field[Name=" + nameLiteral + "]/Scope");
                    listcolumns.Sortable = navigator.GetValue("//Field[Name=" + nameLiteral + "]/Sortable");
                    listcolumns.StaticName = navigator.GetValue("//Field[Name=" + nameLiteral + "]/StaticName");
                    listcolumns.Title = navigator.GetValue("//Field[Name=" + nameLiteral + "]/Title");
                    listcolumns.Type = navigator.GetValue("//Field[Name=" + nameLiteral + "]/Type");
                    listcolumns.Version = navigator.GetValue("//Field[Name=" + nameLiteral + "]/Version");
                    // A field is added only after all its lookups succeed, so no half-filled
                    // ListColumn reaches the list.
                    lstFlds.Add(listcolumns);
                }
            }
            catch (Exception ex)
            {
                // The log entry follows the same pattern as the other two methods, with this
                // method's name and the inner exception's message when present.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetFields", (ex.InnerException ?? ex).Message);
            }
            // The list is never null; it is empty when the input has no Field/Name nodes or when
            // the first field fails.
            return lstFlds;
        }
}
}
