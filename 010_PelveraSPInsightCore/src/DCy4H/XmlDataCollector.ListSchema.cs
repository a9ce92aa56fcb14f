/*
 * Turns an XML result document into typed lists of a list's views, forms, event receivers and
 * content types, plus a content-type report with one row per column reference. Each method works
 * the same way: it selects every Id (or ID) node anywhere in the document, then builds an XPath
 * predicate from that node's text to read each sibling element of the owning record. The methods
 * share no state; each one only reads the navigator it is given. Any exception stops the loop, is
 * logged under "StorageManager", and the method returns the entries already built rather than
 * throwing.
 */
using Microsoft.SqlServer.Server;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Xml.Linq;
using System.Xml.XPath;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace DCy4H
{
    partial class XmlDataCollector:IDataCollector
    {
        #region Esxisting
        /// <summary>
        /// Builds one ListView per View/ID node found anywhere under the navigator. Every property
        /// is a separate XPath search from the document root, keyed on the ID text. View records
        /// use the upper-case element name "ID", while the other record types here use "Id". XPath
        /// is case-sensitive, so the two spellings are not interchangeable.
        /// </summary>
        private List<ListView> GetViews(XPathNavigator navigator)
        {
            // Created before the try block so that a partial list can still be returned after an
            // exception.
            List<ListView> views = new List<ListView>();
            try
            {
                // The leading "//" matches ID children of View elements at any depth. An ID
                // element that is not inside a View is ignored, and a document with no views gives
                // an empty iteration.
                XPathNodeIterator viewList = navigator.Select("//View/ID");
                foreach (XPathNavigator view in viewList)
                {
                    var lstView = new ListView();
                    
                    // Concatenating the XPathNavigator calls its ToString, which yields the node's
                    // string value. The predicate therefore matches every View in the whole
                    // document whose ID has that text, not only the View the iterator is
                    // positioned on.
                    lstView.ColumnsUsedInThisView = navigator.GetValue("//View[ID='" + view + "']/ColumnsUsedInThisView");
                    lstView.BaseViewID = navigator.GetValue("//View[ID='" + view + "']/BaseViewID");
                    lstView.ContentTypeId = navigator.GetValue("//View[ID='" + view + "']/ContentTypeId");
                    lstView.DefaultView = navigator.GetValue("//View[ID='" + view + "']/DefaultView");
                    lstView.DefaultViewForContentType = navigator.GetValue("//View[ID='" + view + "']/DefaultViewForContentType");
                    lstView.IsViewModifiedInHTMLEditor = navigator.GetValue("//View[ID='" + view + "']/IsViewModifiedInHTMLEditor");
                    lstView.FormatsCount = navigator.GetValue("//View[ID='" + view + "']/FormatsCount");
                    lstView.Hidden = navigator.GetValue("//View[ID='" + view + "']/Hidden");
                    // The ID comes straight from the iterated node instead of a lookup, so it
                    // always equals the value used in the predicates above.
                    lstView.ID = view.Value;
                    lstView.ImageUrl = navigator.GetValue("//View[ID='" + view + "']/ImageUrl");
                    lstView.IncludeRootFolder = navigator.GetValue("//View[ID='" + view + "']/IncludeRootFolder");
                    lstView.InlineEditModeEnabled = navigator.GetValue("//View[ID='" + view + "']/InlineEditModeEnabled");
                    lstView.JoinsCount = navigator.GetValue("//View[ID='" + view + "']/JoinsCount");
                    lstView.DocumentLevelInView = navigator.GetValue("//View[ID='" + view + "']/DocumentLevelInView");
                    lstView.Method = navigator.GetValue("//View[ID='" + view + "']/Method");
                    lstView.MobileDefaultView = navigator.GetValue("//View[ID='" + view + "']/MobileDefaultView");
                    lstView.MobileItemLimit = navigator.GetValue("//View[ID='" + view + "']/MobileItemLimit");
                    lstView.MobileSimpleViewField = navigator.GetValue("//View[ID='" + view + "']/MobileSimpleViewField");
                    lstView.MobileUrl = navigator.GetValue("//View[ID='" + view + "']/MobileUrl");
                    lstView.MobileView = navigator.GetValue("//View[ID='" + view + "']/MobileView");
                    lstView.ContentApprovelType = navigator.GetValue("//View[ID='" + view + "']/ContentApprovelType");
                    lstView.TypeOfApplicationToEditView = navigator.GetValue("//View[ID='" + view + "']/TypeOfApplicationToEditView");
                    lstView.ItemsCanBeReordered = navigator.GetValue("//View[ID='" + view + "']/ItemsCanBeReordered");
                    lstView.IsItemsDisplayedPageByPage = navigator.GetValue("//View[ID='" + view + "']/IsItemsDisplayedPageByPage");
                    lstView.IsPersonalView = navigator.GetValue("//View[ID='" + view + "']/IsPersonalView");
                    lstView.IsReadOnlyView = navigator.GetValue("//View[ID='" + view + "']/IsReadOnlyView");
                    lstView.IsViewSupportRecurrence = navigator.GetValue("//View[ID='" + view + "']/IsViewSupportRecurrence");
                    lstView.RequiresClientIntegration = navigator.GetValue("//View[ID='" + view + "']/RequiresClientIntegration");
                    lstView.RowLimit = navigator.GetValue("//View[ID='" + view + "']/RowLimit");
                    lstView.RowLimitExceeded = navigator.GetValue("//View[ID='" + view + "']/RowLimitExceeded");
                    lstView.Scope = navigator.GetValue("//View[ID='" + view + "']/Scope");
                    lstView.ServerRelativeUrl = navigator.GetValue("//View[ID='" + view + "']/ServerRelativeUrl");
                    lstView.IsTabularView = navigator.GetValue("//View[ID='" + view + "']/IsTabularView");
                    lstView.Threaded = navigator.GetValue("//View[ID='" + view + "']/Threaded");
                    lstView.Title = navigator.GetValue("//View[ID='" + view + "']/Title");
                    lstView.ToolbarTemplateName = navigator.GetValue("//View[ID='" + view + "']/ToolbarTemplateName");
                    lstView.ToolbarType = navigator.GetValue("//View[ID='" + view + "']/ToolbarType");
                    lstView.Type = navigator.GetValue("//View[ID='" + view + "']/Type");
                    lstView.Url = navigator.GetValue("//View[ID='" + view + "']/Url");
                    lstView.XslLink = navigator.GetValue("//View[ID='" + view + "']/XslLink");
                    // The view is added only after all of its properties are read. An exception
                    // partway through a view leaves that view out of the result.
                    views.Add(lstView);
                }
            }
            catch (System.Exception ex)
            {
                // Unlike the other methods in this file, this one logs only the outer exception's
                // message. Processing stops at the failing view, and earlier views are still
                // returned below.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetViews", ex.Message);
            }
            return views;
        }
        /// <summary>
        /// Builds one ListForm per Form/Id node, reading five properties per form through
        /// root-level XPath lookups keyed on the Id text.
        /// </summary>
        private List<ListForm> GetForms(XPathNavigator navigator)
        {
            List<ListForm> forms = new List<ListForm>();
            try
            {
                // Selects every Form/Id pair at any depth. Forms without an Id child produce no
                // entry.
                XPathNodeIterator formList = navigator.Select("//Form/Id");
                foreach (XPathNavigator form in formList)
                {
                    var lstForm = new ListForm();
                    lstForm.MobileUrl = navigator.GetValue("//Form[Id='" + form + "']/MobileUrl");
                    // The Id comes from the iterated node, so it matches the key used by the
                    // surrounding lookups.
                    lstForm.Id = form.Value;
                    lstForm.ServerRelativeUrl = navigator.GetValue("//Form[Id='" + form + "']/ServerRelativeUrl");
                    lstForm.TemplateName = navigator.GetValue("//Form[Id='" + form + "']/TemplateName");
                    lstForm.Type = navigator.GetValue("//Form[Id='" + form + "']/Type");
                    lstForm.Url = navigator.GetValue("//Form[Id='" + form + "']/Url");
                    forms.Add(lstForm);
                }
            }
            catch (System.Exception ex)
            {
                // The inner exception's message is logged when there is one, otherwise the outer
                // message. Forms collected before the failure are still returned.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetForms", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return forms;
        }
        /// <summary>
        /// Builds one EventReceiver per EventReceiver/Id node, reading each field with its own
        /// XPath query keyed on the Id text.
        /// </summary>
        private List<EventReceiver> GetEventReceivers(XPathNavigator navigator)
        {
            List<EventReceiver> eventReceivers = new List<EventReceiver>();
            try
            {
                // Every EventReceiver element with an Id child anywhere in the document takes
                // part. The receivers are not grouped by their parent list or content type.
                XPathNodeIterator eventReceiversList = navigator.Select("//EventReceiver/Id");
                foreach (XPathNavigator eventReceiver in eventReceiversList)
                {
                    var eventRecv = new EventReceiver();
                    // The Id is read from the iterated node itself, while every other field is
                    // looked up again by Id from the document root.
                    eventRecv.Id = (eventReceiver.Value);
                    eventRecv.Name = navigator.GetValue("//EventReceiver[Id='" + eventReceiver + "']/Name");
                    eventRecv.ContextItemUrl = navigator.GetValue("//EventReceiver[Id='" + eventReceiver + "']/ContextItemUrl");
                    eventRecv.Credential = navigator.GetValue("//EventReceiver[Id='" + eventReceiver + "']/Credential");
                    eventRecv.Data = navigator.GetValue("//EventReceiver[Id='" + eventReceiver + "']/Data");
                    eventRecv.Filter = navigator.GetValue("//EventReceiver[Id='" + eventReceiver + "']/Filter");
                    eventRecv.HostType = navigator.GetValue("//EventReceiver[Id='" + eventReceiver + "']/HostType");
                    eventRecv.Synchronization = navigator.GetValue("//EventReceiver[Id='" + eventReceiver + "']/Synchronization");
                    eventRecv.Type = navigator.GetValue("//EventReceiver[Id='" + eventReceiver + "']/Type");
                    eventRecv.Url = navigator.GetValue("//EventReceiver[Id='" + eventReceiver + "']/Url");
                    // A receiver is added only after all nine fields have been assigned.
                    eventReceivers.Add(eventRecv);

                }
            }
            catch (System.Exception ex)
            {
                // The inner exception's message is preferred for the log. The list built so far is
                // kept and returned.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetEventReceivers", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return eventReceivers;
        }
        /// <summary>
        /// Builds one ListContentType per ContentType/Id node. The properties are read exactly as
        /// in GetListContentTypeReport below, minus ColumnReferences and the report flag, and no
        /// row is split or filtered.
        /// </summary>
        private List<ListContentType> GetContentTypes(XPathNavigator navigator)
        {
            List<ListContentType> cTypes = new List<ListContentType>();
            try
            {
                // The same selection that GetListContentTypeReport uses, so both methods see the
                // same set of content types in document order.
                XPathNodeIterator ctypesList = navigator.Select("//ContentType/Id");
                foreach (XPathNavigator ctype in ctypesList)
                {
                    var lstcType = new ListContentType();
                    lstcType.Id = ctype.Value;
                    lstcType.Description = navigator.GetValue("//ContentType[Id='" + ctype + "']/Description");
                    lstcType.DescriptionResource = navigator.GetValue("//ContentType[Id='" + ctype + "']/DescriptionResource");
                    lstcType.DisplayFormTemplateName = navigator.GetValue("//ContentType[Id='" + ctype + "']/DisplayFormTemplateName");
                    lstcType.DisplayFormUrl = navigator.GetValue("//ContentType[Id='" + ctype + "']/DisplayFormUrl");
                    lstcType.DocumentTemplate = navigator.GetValue("//ContentType[Id='" + ctype + "']/DocumentTemplate");
                    lstcType.DocumentTemplateUrl = navigator.GetValue("//ContentType[Id='" + ctype + "']/DocumentTemplateUrl");
                    lstcType.EditFormTemplateName = navigator.GetValue("//ContentType[Id='" + ctype + "']/EditFormTemplateName");
                    lstcType.EditFormUrl = navigator.GetValue("//ContentType[Id='" + ctype + "']/EditFormUrl");
                    // EventReceivers is stored as the element's text, not parsed into
                    // EventReceiver objects. GetEventReceivers reads receivers separately from
                    // EventReceiver elements.
                    lstcType.EventReceivers = navigator.GetValue("//ContentType[Id='" + ctype + "']/EventReceivers");
                    lstcType.FeatureId = navigator.GetValue("//ContentType[Id='" + ctype + "']/FeatureId");
                    lstcType.FieldLinksCount = navigator.GetValue("//ContentType[Id='" + ctype + "']/FieldLinksCount");
                    lstcType.Hidden = navigator.GetValue("//ContentType[Id='" + ctype + "']/Hidden");
                    lstcType.JSLink = navigator.GetValue("//ContentType[Id='" + ctype + "']/JSLink");
                    lstcType.MobileEditFormUrl = navigator.GetValue("//ContentType[Id='" + ctype + "']/MobileEditFormUrl");
                    lstcType.MobileDisplayFormUrl = navigator.GetValue("//ContentType[Id='" + ctype + "']/MobileDisplayFormUrl");
                    lstcType.MobileNewFormUrl = navigator.GetValue("//ContentType[Id='" + ctype + "']/MobileNewFormUrl");
                    lstcType.Name = navigator.GetValue("//ContentType[Id='" + ctype + "']/Name");
                    lstcType.NameResource = navigator.GetValue("//ContentType[Id='" + ctype + "']/NameResource");
                    lstcType.NewDocumentControl = navigator.GetValue("//ContentType[Id='" + ctype + "']/NewDocumentControl");
                    lstcType.NewFormTemplateName = navigator.GetValue("//ContentType[Id='" + ctype + "']/NewFormTemplateName");
                    lstcType.NewFormUrl = navigator.GetValue("//ContentType[Id='" + ctype + "']/NewFormUrl");
                    lstcType.Parent = navigator.GetValue("//ContentType[Id='" + ctype + "']/Parent");
                    lstcType.ParentWeb = navigator.GetValue("//ContentType[Id='" + ctype + "']/ParentWeb");
                    lstcType.ReadOnly = navigator.GetValue("//ContentType[Id='" + ctype + "']/ReadOnly");
                    lstcType.RequireClientRenderingOnNew = navigator.GetValue("//ContentType[Id='" + ctype + "']/RequireClientRenderingOnNew");
                    lstcType.ResourceFolder = navigator.GetValue("//ContentType[Id='" + ctype + "']/ResourceFolder");
                    lstcType.ResourceFolder = navigator.GetValue("//ContentType[Id='" + ctype + "']/ResourceFolder");
                    lstcType.Scope = navigator.GetValue("//ContentType[Id='" + ctype + "']/Scope");
                    lstcType.Sealed = navigator.GetValue("//ContentType[Id='" + ctype + "']/Sealed");
                    lstcType.Version = navigator.GetValue("//ContentType[Id='" + ctype + "']/Version");
                    lstcType.WorkflowAssociationsCount = navigator.GetValue("//ContentType[Id='" + ctype + "']/WorkflowAssociationsCount");
                    // Added only once every property read has completed without an exception.
                    cTypes.Add(lstcType);
                }
            }
            catch (System.Exception ex)
            {
                // The log message prefers the inner exception. Content types added before the
                // failure are returned.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetContentTypes", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            return cTypes;
        }

        #endregion
        /// <summary>
        /// This function is used to retrieve the details about the content types in list/library.
        /// </summary>
        /// <param name="navigator">XPath Navigator for the given result</param>
        /// <returns>Returns the list of content type reports for the given result</returns>
        public List<SiteContentTypeReport> GetListContentTypeReport(XPathNavigator navigator)
        {
            // Report rows accumulate here across all qualifying content types. The list is created
            // outside the try block so that rows built before a failure are still returned.
            List<SiteContentTypeReport> contentTypeReports = new List<SiteContentTypeReport>();
            try
            {
                // Iterates the same ContentType/Id set as GetContentTypes. Only the flagged
                // entries below yield report rows.
                XPathNodeIterator contentTypesList = navigator.Select("//ContentType/Id");
                foreach (XPathNavigator contentType in contentTypesList)
                {
                    // Convert.ToBoolean on a string accepts "True" or "False" in any letter case
                    // and returns false for null. Any other text throws FormatException, which
                    // ends the whole report in the catch block rather than skipping just this
                    // content type.
                    if (Convert.ToBoolean(navigator.GetValue("//ContentType[Id='" + contentType + "']/IsContentTypeReport")))
                    {
                        string[] referencedValues = null;
                        // ColumnReferences holds a pipe-separated list of values. Each value
                        // becomes its own report row. If this lookup returned null, EndsWith would
                        // throw, and the catch block would end the report.
                        string colRef = navigator.GetValue("//ContentType[Id='" + contentType + "']/ColumnReferences");
                        // Only one trailing pipe is removed. For example, "A|B|" has its last pipe
                        // at index 3, and Remove(3) leaves "A|B", which splits into "A" and "B".
                        // Without this step, Split would add a third, empty entry. "A||" becomes
                        // "A|" and still yields an empty second value.
                        if (colRef.EndsWith("|"))
                        {
                            int len = colRef.LastIndexOf('|');
                            colRef = colRef.Remove(len);
                        }
                        // An empty ColumnReferences string splits into a single empty value, so a
                        // flagged content type always produces at least one row.
                        referencedValues = colRef.Split('|');
                        // Every row for this content type repeats the same content type fields.
                        // Only ColumnReferences differs between rows, so n references give n
                        // near-identical rows.
                        foreach (string refValue in referencedValues)
                        {
                            var contentTypeReport = new SiteContentTypeReport();
                            // SiteUrl, SiteCollectionUrl and SiteCollectionID are read from their
                            // first match anywhere in the document. They are the same for every
                            // row and are looked up again on each iteration.
                            contentTypeReport.SiteUrl = navigator.GetValue("//SiteUrl");
                            contentTypeReport.SiteCollectionUrl = navigator.GetValue("//SiteCollectionUrl");
                            contentTypeReport.SiteCollectionID = navigator.GetValue("//SiteCollectionID");
                            // Convert.ToInt32 of a string returns 0 for null. Non-numeric text
                            // throws FormatException, which aborts the whole report through the
                            // catch block below.
                            contentTypeReport.JobId = Convert.ToInt32(navigator.GetValue("//JID"));
                            contentTypeReport.Description = navigator.GetValue("//ContentType[Id='" + contentType + "']/Description");
                            contentTypeReport.DescriptionResource = navigator.GetValue("//ContentType[Id='" + contentType + "']/DescriptionResource");
                            contentTypeReport.DisplayFormTemplateName = navigator.GetValue("//ContentType[Id='" + contentType + "']/DisplayFormTemplateName");
                            contentTypeReport.DisplayFormUrl = navigator.GetValue("//ContentType[Id='" + contentType + "']/DisplayFormUrl");
                            contentTypeReport.DocumentTemplate = navigator.GetValue("//ContentType[Id='" + contentType + "']/DocumentTemplate");
                            contentTypeReport.DocumentTemplateUrl = navigator.GetValue("//ContentType[Id='" + contentType + "']/DocumentTemplateUrl");
                            contentTypeReport.EditFormTemplateName = navigator.GetValue("//ContentType[Id='" + contentType + "']/EditFormTemplateName");
                            contentTypeReport.EditFormUrl = navigator.GetValue("//ContentType[Id='" + contentType + "']/EditFormUrl");
                            contentTypeReport.EventReceivers = navigator.GetValue("//ContentType[Id='" + contentType + "']/EventReceivers");
                            contentTypeReport.FeatureId = navigator.GetValue("//ContentType[Id='" + contentType + "']/FeatureId");
                            contentTypeReport.FieldLinksCount = navigator.GetValue("//ContentType[Id='" + contentType + "']/FieldLinksCount");
                            contentTypeReport.Hidden = navigator.GetValue("//ContentType[Id='" + contentType + "']/Hidden");
                            // Holds only the single split value, not the full pipe-separated list
                            // read above.
                            contentTypeReport.ColumnReferences = refValue;
                            // The Id comes from the iterated node, so all rows from one content
                            // type share it.
                            contentTypeReport.Id = contentType.Value;
                            contentTypeReport.JSLink = navigator.GetValue("//ContentType[Id='" + contentType + "']/JSLink");
                            contentTypeReport.MobileEditFormUrl = navigator.GetValue("//ContentType[Id='" + contentType + "']/MobileEditFormUrl");
                            contentTypeReport.MobileDisplayFormUrl = navigator.GetValue("//ContentType[Id='" + contentType + "']/MobileDisplayFormUrl");
                            contentTypeReport.MobileNewFormUrl = navigator.GetValue("//ContentType[Id='" + contentType + "']/MobileNewFormUrl");
                            contentTypeReport.Name = navigator.GetValue("//ContentType[Id='" + contentType + "']/Name");
                            contentTypeReport.NameResource = navigator.GetValue("//ContentType[Id='" + contentType + "']/NameResource");
                            contentTypeReport.NewDocumentControl = navigator.GetValue("//ContentType[Id='" + contentType + "']/NewDocumentControl");
                            contentTypeReport.NewFormTemplateName = navigator.GetValue("//ContentType[Id='" + contentType + "']/NewFormTemplateName");
                            contentTypeReport.NewFormUrl = navigator.GetValue("//ContentType[Id='" + contentType + "']/NewFormUrl");
                            contentTypeReport.Parent = navigator.GetValue("//ContentType[Id='" + contentType + "']/Parent");
                            contentTypeReport.ParentWeb = navigator.GetValue("//ContentType[Id='" + contentType + "']/ParentWeb");
                            contentTypeReport.ReadOnly = navigator.GetValue("//ContentType[Id='" + contentType + "']/ReadOnly");
                            contentTypeReport.RequireClientRenderingOnNew = navigator.GetValue("//ContentType[Id='" + contentType + "']/RequireClientRenderingOnNew");
                            contentTypeReport.ResourceFolder = navigator.GetValue("//ContentType[Id='" + contentType + "']/ResourceFolder");
                            contentTypeReport.ResourceFolder = navigator.GetValue("//ContentType[Id='" + contentType + "']/ResourceFolder");
                            contentTypeReport.Scope = navigator.GetValue("//ContentType[Id='" + contentType + "']/Scope");
                            contentTypeReport.Sealed = navigator.GetValue("//ContentType[Id='" + contentType + "']/Sealed");
                            contentTypeReport.Version = navigator.GetValue("//ContentType[Id='" + contentType + "']/Version");
                            contentTypeReport.WorkflowAssociationsCount = navigator.GetValue("//ContentType[Id='" + contentType + "']/WorkflowAssociationsCount");
                            // A row is added only after all of its fields are read. A failure on a
                            // later reference leaves the earlier rows in place.
                            contentTypeReports.Add(contentTypeReport);
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Logs the inner exception's message when present, otherwise the outer one. The
                // rows already built are still returned, so a failure shows only as a shorter
                // report.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StorageManager", "GetListContentTypeReport", ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            }
            // An empty list is returned when no content type is flagged, when the document has no
            // ContentType/Id nodes, or when the first flagged content type fails.
            return contentTypeReports;
        }
        

    }
}
