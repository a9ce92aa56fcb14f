/*
 * Copies the settings of a list view data model into flat string properties, labelled with
 * DisplayName attributes for UI binding, and compares two such view models to report which
 * settings differ. GetDifference returns readable labels for the differing properties. When the
 * static listViewSelectedProperties list is set, it checks only the property names in that list;
 * when the list is null, it checks all 39 properties. GetLiveDifference ignores the selection and
 * always checks a fixed set of 36. Both compare with string equality, so matches are
 * case-sensitive and labels come out in a fixed order.
 */
using Microsoft.CSharp;
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Linq;
namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// Every property is a string, including flags and counts, so all comparisons on this type are
    /// textual: "5" and "05" count as different values even though they mean the same number.
    /// </summary>
    public class ListViewViewModel
    {
        /// <summary>
        /// Static, so one list is shared by every instance and every caller of GetDifference in the
        /// process. It holds property identifiers such as "RowLimit", not display labels. Null
        /// means compare everything; an empty list means compare nothing and always yields an empty
        /// result. Changing it between two calls changes what the second call reports.
        /// </summary>
        public static System.Collections.Generic.List<string> listViewSelectedProperties;
        /// <summary>
        /// Copies each setting one to one from the data model. A null view skips the copy and
        /// leaves every property null, and two such empty models compare equal on every property.
        /// </summary>
        public ListViewViewModel(Core.Models.DataModels.ListView view)
        {
            // An exception during the copy is logged and not rethrown, so the object is still
            // returned, holding only the properties assigned before the failure.
            try
            {
                if (view != null)
                {
                    Url = view.Url;
                    Title = view.Title;
                    BaseViewID = view.BaseViewID;
                    // Values are stored exactly as the data model returns them, with no trimming
                    // or case folding, so whitespace and casing survive into the comparisons
                    // below.
                    ColumnsUsedInThisView = view.ColumnsUsedInThisView;
                    ContentApprovelType = view.ContentApprovelType;
                    ContentTypeId = view.ContentTypeId;
                    DefaultView = view.DefaultView;
                    DefaultViewForContentType = view.DefaultViewForContentType;
                    DocumentLevelInView = view.DocumentLevelInView;
                    FormatsCount = view.FormatsCount;
                    Hidden = view.Hidden;
                    ImageUrl = view.ImageUrl;
                    IncludeRootFolder = view.IncludeRootFolder;
                    InlineEditModeEnabled = view.InlineEditModeEnabled;
                    IsItemsDisplayedPageByPage = view.IsItemsDisplayedPageByPage;
                    IsPersonalView = view.IsPersonalView;
                    IsReadOnlyView = view.IsReadOnlyView;
                    IsTabularView = view.IsTabularView;
                    IsViewModifiedInHTMLEditor = view.IsViewModifiedInHTMLEditor;
                    IsViewSupportRecurrence = view.IsViewSupportRecurrence;
                    ItemsCanBeReordered = view.ItemsCanBeReordered;
                    JoinsCount = view.JoinsCount;
                    Method = view.Method;
                    MobileDefaultView = view.MobileDefaultView;
                    MobileItemLimit = view.MobileItemLimit;
                    MobileSimpleViewField = view.MobileSimpleViewField;
                    MobileUrl = view.MobileUrl;
                    MobileView = view.MobileView;
                    RequiresClientIntegration = view.RequiresClientIntegration;
                    // RowLimit is kept as text here, so a limit read back as "30" and one read
                    // back as "30.0" will later be reported as different.
                    RowLimit = view.RowLimit;
                    RowLimitExceeded = view.RowLimitExceeded;
                    Scope = view.Scope;
                    ServerRelativeUrl = view.ServerRelativeUrl;
                    Threaded = view.Threaded;
                    ToolbarTemplateName = view.ToolbarTemplateName;
                    ToolbarType = view.ToolbarType;
                    Type = view.Type;
                    TypeOfApplicationToEditView = view.TypeOfApplicationToEditView;
                    XslLink = view.XslLink;
                }
            }
            catch (Exception ex)
            {
                // The log entry names this class and constructor; callers receive no signal and
                // cannot tell a partial copy from a complete one.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListViewViewModel", "ListViewViewModel", ex);
            }
        }

        /// <summary>
        /// With no DisplayName attribute, TypeDescriptor-based UI shows the property name itself,
        /// which here equals the label the comparison methods report.
        /// </summary>
        public string Title { get; set; }

        /// <summary>
        /// DisplayName texts are separate literals from the labels the comparison methods add, so
        /// editing an attribute does not change what GetDifference reports.
        /// </summary>
        [System.ComponentModel.DisplayName("Columns used in this view")]
        public string ColumnsUsedInThisView { get; set; }

        [System.ComponentModel.DisplayName("Base view ID")]
        public string BaseViewID { get; set; }

        [System.ComponentModel.DisplayName("Content type ID")]
        public string ContentTypeId { get; set; }

        [System.ComponentModel.DisplayName("Default view")]
        public string DefaultView { get; set; }

        [System.ComponentModel.DisplayName("Default view for content type")]
        public string DefaultViewForContentType { get; set; }

        [System.ComponentModel.DisplayName("Is view modified in HTML editor")]
        public string IsViewModifiedInHTMLEditor { get; set; }

        [System.ComponentModel.DisplayName("Formats count")]
        public string FormatsCount { get; set; }

        public string Hidden { get; set; }

        [System.ComponentModel.DisplayName("Image Url")]
        public string ImageUrl { get; set; }

        [System.ComponentModel.DisplayName("Include root folder")]
        public string IncludeRootFolder { get; set; }

        [System.ComponentModel.DisplayName("Inline edit mode enabled")]
        public string InlineEditModeEnabled { get; set; }

        [System.ComponentModel.DisplayName("Joins count")]
        public string JoinsCount { get; set; }

        [System.ComponentModel.DisplayName("Document level in view")]
        public string DocumentLevelInView { get; set; }

        public string Method { get; set; }

        [System.ComponentModel.DisplayName("Mobile default view")]
        public string MobileDefaultView { get; set; }

        [System.ComponentModel.DisplayName("Mobile item limit")]
        public string MobileItemLimit { get; set; }

        [System.ComponentModel.DisplayName("Mobile simple view field")]
        public string MobileSimpleViewField { get; set; }

        [System.ComponentModel.DisplayName("Mobile URL")]
        public string MobileUrl { get; set; }

        [System.ComponentModel.DisplayName("Mobile view")]
        public string MobileView { get; set; }

        [System.ComponentModel.DisplayName("Content approvel type")]
        public string ContentApprovelType { get; set; }

        [System.ComponentModel.DisplayName("Type of application to edit view")]
        public string TypeOfApplicationToEditView { get; set; }

        [System.ComponentModel.DisplayName("Items can be reordered")]
        public string ItemsCanBeReordered { get; set; }

        [System.ComponentModel.DisplayName("Is items displayed page by page")]
        public string IsItemsDisplayedPageByPage { get; set; }

        [System.ComponentModel.DisplayName("Is personal view")]
        public string IsPersonalView { get; set; }

        [System.ComponentModel.DisplayName("Is readonly view")]
        public string IsReadOnlyView { get; set; }

        [System.ComponentModel.DisplayName("Is view support recurrence")]
        public string IsViewSupportRecurrence { get; set; }

        [System.ComponentModel.DisplayName("Requires client integration")]
        public string RequiresClientIntegration { get; set; }

        [System.ComponentModel.DisplayName("Row limit")]
        public string RowLimit { get; set; }

        [System.ComponentModel.DisplayName("Row limit exceeded")]
        public string RowLimitExceeded { get; set; }

        public string Scope { get; set; }

        [System.ComponentModel.DisplayName("Server relative URL")]
        public string ServerRelativeUrl { get; set; }

        [System.ComponentModel.DisplayName("Is tabular view")]
        public string IsTabularView { get; set; }

        public string Threaded { get; set; }

        [System.ComponentModel.DisplayName("Toolbar template name")]
        public string ToolbarTemplateName { get; set; }

        [System.ComponentModel.DisplayName("Toolbar type")]
        public string ToolbarType { get; set; }

        public string Type { get; set; }

        [System.ComponentModel.DisplayName("URL")]
        public string Url { get; set; }

        /// <summary>
        /// No DisplayName, so "XslLink" is both the displayed name and the reported label.
        /// </summary>
        public string XslLink { get; set; }
    }
    /// <summary>
    /// Extension methods are called as origin.GetDifference(destination). Because the call is
    /// static, a null origin still enters the method body and only fails when one of its properties
    /// is first read.
    /// </summary>
    public static class ListViewViewModelExtension
    {
        /// <summary>
        /// Returns a new list of labels, one per differing property, in the fixed order of the
        /// checks below; neither view model is changed. Example: with the selection set to
        /// ["RowLimit","Title"], origin RowLimit "30" and Title "All Items", and destination
        /// RowLimit "100" and Title "All Items", the result is ["Row limit"].
        /// </summary>
        public static System.Collections.Generic.List<string> GetDifference(
            this ListViewViewModel ListViewOrigin,
            ListViewViewModel ListViewDestination
        )
        {
            // A fresh list is built on each call, so callers may keep or modify it. It is never
            // null, only empty when nothing selected differs.
            System.Collections.Generic.List<string> lstProperties =
                new System.Collections.Generic.List<string>();

            // Both branches run the same 39 checks in the same order and add the same labels. The
            // selected branch only adds a membership test on the property identifier before each
            // comparison.
            if (ListViewViewModel.listViewSelectedProperties != null)
            {
                // Contains uses the default case-sensitive string equality, so an entry
                // "baseviewid" does not select this check. The && short-circuits, so an unselected
                // property never reads either view model; with no matching entries, even null
                // arguments return an empty list.
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("BaseViewID")
                    && ListViewOrigin.BaseViewID != ListViewDestination.BaseViewID
                )
                {
                    // Labels are readable literals, not property identifiers; mapping a returned
                    // label back to its property needs a separate lookup.
                    lstProperties.Add("Base view ID");
                }
                // String != compares values ordinally and case-sensitively: "Title,Modified" and
                // "Title, Modified" differ, two nulls are equal, and null against "" differs.
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "ColumnsUsedInThisView"
                    )
                    && ListViewOrigin.ColumnsUsedInThisView
                        != ListViewDestination.ColumnsUsedInThisView
                )
                {
                    lstProperties.Add("Columns used in this view");
                }
                // The selection entry must spell the identifier exactly as declared,
                // "ContentApprovelType", for this property to be compared.
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "ContentApprovelType"
                    )
                    && ListViewOrigin.ContentApprovelType
                        != ListViewDestination.ContentApprovelType
                )
                {
                    lstProperties.Add("Content approvel type");
                }
                // A null on one side and an empty string on the other count as a difference, so a
                // model built from a null view differs from one holding blank values.
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("ContentTypeId")
                    && ListViewOrigin.ContentTypeId != ListViewDestination.ContentTypeId
                )
                {
                    lstProperties.Add("Content type ID");
                }
                // Nothing normalises case before comparing, so "True" against "true" is reported
                // as "Default view".
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("DefaultView")
                    && ListViewOrigin.DefaultView != ListViewDestination.DefaultView
                )
                {
                    lstProperties.Add("Default view");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "DefaultViewForContentType"
                    )
                    && ListViewOrigin.DefaultViewForContentType
                        != ListViewDestination.DefaultViewForContentType
                )
                {
                    lstProperties.Add("Default view for content type");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "DocumentLevelInView"
                    )
                    && ListViewOrigin.DocumentLevelInView
                        != ListViewDestination.DocumentLevelInView
                )
                {
                    lstProperties.Add("Document level in view");
                }
                // Counts are compared as text, not numbers: "2" against "02" is reported as
                // "Formats count" although the numeric values match.
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("FormatsCount")
                    && ListViewOrigin.FormatsCount != ListViewDestination.FormatsCount
                )
                {
                    lstProperties.Add("Formats count");
                }
                // Here the selection entry and the reported label are the same word, "Hidden".
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("Hidden")
                    && ListViewOrigin.Hidden != ListViewDestination.Hidden
                )
                {
                    lstProperties.Add("Hidden");
                }
                // URLs are compared character for character, so a trailing slash or different
                // letter case on one side is enough to report a difference.
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("ImageUrl")
                    && ListViewOrigin.ImageUrl != ListViewDestination.ImageUrl
                )
                {
                    lstProperties.Add("Image URL");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "IncludeRootFolder"
                    )
                    && ListViewOrigin.IncludeRootFolder
                        != ListViewDestination.IncludeRootFolder
                )
                {
                    lstProperties.Add("Include root folder");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "InlineEditModeEnabled"
                    )
                    && ListViewOrigin.InlineEditModeEnabled
                        != ListViewDestination.InlineEditModeEnabled
                )
                {
                    lstProperties.Add("Inline edit mode enabled");
                }
                // Long identifiers such as this one must appear in the selection list exactly; a
                // label such as "Is items displayed page by page" does not match.
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "IsItemsDisplayedPageByPage"
                    )
                    && ListViewOrigin.IsItemsDisplayedPageByPage
                        != ListViewDestination.IsItemsDisplayedPageByPage
                )
                {
                    lstProperties.Add("Is items displayed page by page");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("IsPersonalView")
                    && ListViewOrigin.IsPersonalView != ListViewDestination.IsPersonalView
                )
                {
                    lstProperties.Add("Is personal view");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("IsReadOnlyView")
                    && ListViewOrigin.IsReadOnlyView != ListViewDestination.IsReadOnlyView
                )
                {
                    lstProperties.Add("Is readonly view");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("IsTabularView")
                    && ListViewOrigin.IsTabularView != ListViewDestination.IsTabularView
                )
                {
                    lstProperties.Add("Is tabular view");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "IsViewModifiedInHTMLEditor"
                    )
                    && ListViewOrigin.IsViewModifiedInHTMLEditor
                        != ListViewDestination.IsViewModifiedInHTMLEditor
                )
                {
                    lstProperties.Add("Is view modified in HTML editor");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "IsViewSupportRecurrence"
                    )
                    && ListViewOrigin.IsViewSupportRecurrence
                        != ListViewDestination.IsViewSupportRecurrence
                )
                {
                    lstProperties.Add("Is view support recurrence");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "ItemsCanBeReordered"
                    )
                    && ListViewOrigin.ItemsCanBeReordered
                        != ListViewDestination.ItemsCanBeReordered
                )
                {
                    lstProperties.Add("Items can be reordered");
                }
                // Worked case: origin JoinsCount "0" and destination "" differ, so "Joins count"
                // is added, although both may mean no joins.
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("JoinsCount")
                    && ListViewOrigin.JoinsCount != ListViewDestination.JoinsCount
                )
                {
                    lstProperties.Add("Joins count");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("Method")
                    && ListViewOrigin.Method != ListViewDestination.Method
                )
                {
                    lstProperties.Add("Method");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "MobileDefaultView"
                    )
                    && ListViewOrigin.MobileDefaultView
                        != ListViewDestination.MobileDefaultView
                )
                {
                    lstProperties.Add("Mobile default view");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("MobileItemLimit")
                    && ListViewOrigin.MobileItemLimit != ListViewDestination.MobileItemLimit
                )
                {
                    lstProperties.Add("Mobile item limit");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "MobileSimpleViewField"
                    )
                    && ListViewOrigin.MobileSimpleViewField
                        != ListViewDestination.MobileSimpleViewField
                )
                {
                    lstProperties.Add("Mobile simple view field");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("MobileUrl")
                    && ListViewOrigin.MobileUrl != ListViewDestination.MobileUrl
                )
                {
                    lstProperties.Add("Mobile URL");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("MobileView")
                    && ListViewOrigin.MobileView != ListViewDestination.MobileView
                )
                {
                    lstProperties.Add("Mobile view");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "RequiresClientIntegration"
                    )
                    && ListViewOrigin.RequiresClientIntegration
                        != ListViewDestination.RequiresClientIntegration
                )
                {
                    lstProperties.Add("Requires client integration");
                }
                // Worked case: origin "30", destination "100"; if "RowLimit" is selected, "Row
                // limit" is appended after any earlier labels in this sequence.
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("RowLimit")
                    && ListViewOrigin.RowLimit != ListViewDestination.RowLimit
                )
                {
                    lstProperties.Add("Row limit");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("RowLimitExceeded")
                    && ListViewOrigin.RowLimitExceeded != ListViewDestination.RowLimitExceeded
                )
                {
                    lstProperties.Add("Row limit exceeded");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("Scope")
                    && ListViewOrigin.Scope != ListViewDestination.Scope
                )
                {
                    lstProperties.Add("Scope");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "ServerRelativeUrl"
                    )
                    && ListViewOrigin.ServerRelativeUrl
                        != ListViewDestination.ServerRelativeUrl
                )
                {
                    lstProperties.Add("Server relative URL");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("Threaded")
                    && ListViewOrigin.Threaded != ListViewDestination.Threaded
                )
                {
                    lstProperties.Add("Threaded");
                }
                // The checks follow the alphabetical order of property identifiers, not the
                // constructor's order. The result therefore lists "Title" after "Threaded",
                // whatever order the selection list uses.
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("Title")
                    && ListViewOrigin.Title != ListViewDestination.Title
                )
                {
                    lstProperties.Add("Title");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "ToolbarTemplateName"
                    )
                    && ListViewOrigin.ToolbarTemplateName
                        != ListViewDestination.ToolbarTemplateName
                )
                {
                    lstProperties.Add("Toolbar template name");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("ToolbarType")
                    && ListViewOrigin.ToolbarType != ListViewDestination.ToolbarType
                )
                {
                    lstProperties.Add("Toolbar type");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("Type")
                    && ListViewOrigin.Type != ListViewDestination.Type
                )
                {
                    lstProperties.Add("Type");
                }
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains(
                        "TypeOfApplicationToEditView"
                    )
                    && ListViewOrigin.TypeOfApplicationToEditView
                        != ListViewDestination.TypeOfApplicationToEditView
                )
                {
                    lstProperties.Add("Type of application to edit view");
                }
                // The selection entry is "Url" but the label reported is "URL".
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("Url")
                    && ListViewOrigin.Url != ListViewDestination.Url
                )
                {
                    lstProperties.Add("URL");
                }
                // The last check; the selected branch can return at most 39 labels, and fewer when
                // the selection omits properties.
                if (
                    ListViewViewModel.listViewSelectedProperties.Contains("XslLink")
                    && ListViewOrigin.XslLink != ListViewDestination.XslLink
                )
                {
                    lstProperties.Add("XslLink");
                }
            }
            else
            {
                // With no selection list, both arguments are read unconditionally. A null origin
                // or destination therefore throws NullReferenceException here, and nothing in this
                // method catches it.
                if (ListViewOrigin.BaseViewID != ListViewDestination.BaseViewID)
                {
                    lstProperties.Add("Base view ID");
                }
                if (
                    ListViewOrigin.ColumnsUsedInThisView
                    != ListViewDestination.ColumnsUsedInThisView
                )
                {
                    lstProperties.Add("Columns used in this view");
                }
                // Labels and their order match the selected branch exactly, so callers can handle
                // both cases with the same code.
                if (ListViewOrigin.ContentApprovelType != ListViewDestination.ContentApprovelType)
                {
                    lstProperties.Add("Content approvel type");
                }
                if (ListViewOrigin.ContentTypeId != ListViewDestination.ContentTypeId)
                {
                    lstProperties.Add("Content type ID");
                }
                if (ListViewOrigin.DefaultView != ListViewDestination.DefaultView)
                {
                    lstProperties.Add("Default view");
                }
                if (
                    ListViewOrigin.DefaultViewForContentType
                    != ListViewDestination.DefaultViewForContentType
                )
                {
                    lstProperties.Add("Default view for content type");
                }
                // Values are compared as whole strings; nothing is parsed.
                if (ListViewOrigin.DocumentLevelInView != ListViewDestination.DocumentLevelInView)
                {
                    lstProperties.Add("Document level in view");
                }
                // Worked case: origin "1", destination "1" adds nothing; origin "1", destination
                // "1 " adds "Formats count" because of the trailing space.
                if (ListViewOrigin.FormatsCount != ListViewDestination.FormatsCount)
                {
                    lstProperties.Add("Formats count");
                }
                if (
                    ListViewOrigin.Hidden != ListViewDestination.Hidden
                )
                {
                    lstProperties.Add("Hidden");
                }
                if (ListViewOrigin.ImageUrl != ListViewDestination.ImageUrl)
                {
                    lstProperties.Add("Image URL");
                }
                if (ListViewOrigin.IncludeRootFolder != ListViewDestination.IncludeRootFolder)
                {
                    lstProperties.Add("Include root folder");
                }
                if (ListViewOrigin.InlineEditModeEnabled != ListViewDestination.InlineEditModeEnabled)
                {
                    lstProperties.Add("Inline edit mode enabled");
                }
                if (ListViewOrigin.IsItemsDisplayedPageByPage != ListViewDestination.IsItemsDisplayedPageByPage)
                {
                    lstProperties.Add("Is items displayed page by page");
                }
                if (
                    ListViewOrigin.IsPersonalView != ListViewDestination.IsPersonalView
                )
                {
                    lstProperties.Add("Is personal view");
                }
                if (
                    ListViewOrigin.IsReadOnlyView != ListViewDestination.IsReadOnlyView
                )
                {
                    lstProperties.Add("Is readonly view");
                }
                if (
                    ListViewOrigin.IsTabularView != ListViewDestination.IsTabularView
                )
                {
                    lstProperties.Add("Is tabular view");
                }
                if (
                    ListViewOrigin.IsViewModifiedInHTMLEditor != ListViewDestination.IsViewModifiedInHTMLEditor
                )
                {
                    lstProperties.Add("Is view modified in HTML editor");
                }
                if (ListViewOrigin.IsViewSupportRecurrence != ListViewDestination.IsViewSupportRecurrence)
                {
                    lstProperties.Add("Is view support recurrence");
                }
                if (ListViewOrigin.ItemsCanBeReordered != ListViewDestination.ItemsCanBeReordered)
                {
                    lstProperties.Add("Items can be reordered");
                }
                // Every check runs independently, so several differences are all reported rather
                // than stopping at the first.
                if (ListViewOrigin.JoinsCount != ListViewDestination.JoinsCount)
                {
                    lstProperties.Add("Joins count");
                }
                if (
                    ListViewOrigin.Method != ListViewDestination.Method
                )
                {
                    lstProperties.Add("Method");
                }
                if (ListViewOrigin.MobileDefaultView != ListViewDestination.MobileDefaultView)
                {
                    lstProperties.Add("Mobile default view");
                }
                if (
                    ListViewOrigin.MobileItemLimit != ListViewDestination.MobileItemLimit
                )
                {
                    lstProperties.Add("Mobile item limit");
                }
                if (
                    ListViewOrigin.MobileSimpleViewField != ListViewDestination.MobileSimpleViewField
                )
                {
                    lstProperties.Add("Mobile simple view field");
                }
                if (
                    ListViewOrigin.MobileUrl != ListViewDestination.MobileUrl
                )
                {
                    lstProperties.Add("Mobile URL");
                }
                if (
                    ListViewOrigin.MobileView != ListViewDestination.MobileView
                )
                {
                    lstProperties.Add("Mobile view");
                }
                if ( ListViewOrigin.RequiresClientIntegration != ListViewDestination.RequiresClientIntegration)
                {
                    lstProperties.Add("Requires client integration");
                }
                // Worked case: with the selection null, origin RowLimit "30" and destination
                // "100", with all else equal, returns exactly ["Row limit"].
                if (
                   ListViewOrigin.RowLimit != ListViewDestination.RowLimit
                )
                {
                    lstProperties.Add("Row limit");
                }
                if (
                   ListViewOrigin.RowLimitExceeded != ListViewDestination.RowLimitExceeded
                )
                {
                    lstProperties.Add("Row limit exceeded");
                }
                if (
                    ListViewOrigin.Scope != ListViewDestination.Scope
                )
                {
                    lstProperties.Add("Scope");
                }
                if (ListViewOrigin.ServerRelativeUrl != ListViewDestination.ServerRelativeUrl)
                {
                    lstProperties.Add("Server relative URL");
                }
                if (
                    ListViewOrigin.Threaded != ListViewDestination.Threaded
                )
                {
                    lstProperties.Add("Threaded");
                }
                // Title sits between Threaded and ToolbarTemplateName, following the alphabetical
                // order of the identifiers.
                if (
                    ListViewOrigin.Title != ListViewDestination.Title
                )
                {
                    lstProperties.Add("Title");
                }
                if (
                    ListViewOrigin.ToolbarTemplateName != ListViewDestination.ToolbarTemplateName
                )
                {
                    lstProperties.Add("Toolbar template name");
                }
                if (
                    ListViewOrigin.ToolbarType != ListViewDestination.ToolbarType
                )
                {
                    lstProperties.Add("Toolbar type");
                }
                if (
                    ListViewOrigin.Type != ListViewDestination.Type
                )
                {
                    lstProperties.Add("Type");
                }
                if (
                    ListViewOrigin.TypeOfApplicationToEditView != ListViewDestination.TypeOfApplicationToEditView
                )
                {
                    lstProperties.Add("Type of application to edit view");
                }
                if (
                    ListViewOrigin.Url != ListViewDestination.Url
                )
                {
                    lstProperties.Add("URL");
                }
                if (
                    ListViewOrigin.XslLink != ListViewDestination.XslLink
                )
                {
                    // If every one of the 39 properties differs, all 39 labels are returned, each
                    // once.
                    lstProperties.Add("XslLink");
                }
            }
            // Only one branch runs and each property is tested once. Duplicate entries in the
            // selection list therefore never produce duplicate labels.
            return lstProperties;
        }

        /// <summary>
        /// Always compares, ignoring listViewSelectedProperties, and checks 36 properties:
        /// ImageUrl, MobileDefaultView and MobileUrl are not compared. Two views differing only in
        /// those three return an empty list. Labels and their order match GetDifference for the
        /// properties it does check.
        /// </summary>
        public static System.Collections.Generic.List<string> GetLiveDifference(
            this ListViewViewModel ListViewOrigin,
            ListViewViewModel ListViewDestination
        )
        {
            // As in GetDifference, a fresh list is built that the caller owns.
            System.Collections.Generic.List<string> lstProperties =
                new System.Collections.Generic.List<string>();

            // Both arguments are read at once with no guard, so a null on either side throws
            // NullReferenceException to the caller.
            if (ListViewOrigin.BaseViewID != ListViewDestination.BaseViewID)
            {
                lstProperties.Add("Base view ID");
            }
            if (ListViewOrigin.ColumnsUsedInThisView != ListViewDestination.ColumnsUsedInThisView)
            {
                lstProperties.Add("Columns used in this view");
            }
            if (ListViewOrigin.ContentApprovelType != ListViewDestination.ContentApprovelType)
            {
                lstProperties.Add("Content approvel type");
            }
            if (ListViewOrigin.ContentTypeId != ListViewDestination.ContentTypeId)
            {
                lstProperties.Add("Content type ID");
            }
            if (ListViewOrigin.DefaultView != ListViewDestination.DefaultView)
            {
                lstProperties.Add("Default view");
            }
            if (ListViewOrigin.DefaultViewForContentType != ListViewDestination.DefaultViewForContentType)
            {
                lstProperties.Add("Default view for content type");
            }
            if (ListViewOrigin.DocumentLevelInView != ListViewDestination.DocumentLevelInView)
            {
                lstProperties.Add("Document level in view");
            }
            if (ListViewOrigin.FormatsCount != ListViewDestination.FormatsCount)
            {
                lstProperties.Add("Formats count");
            }
            if (ListViewOrigin.Hidden != ListViewDestination.Hidden)
            {
                lstProperties.Add("Hidden");
            }
            // ImageUrl is not compared between Hidden and this check, unlike in GetDifference.
            if (ListViewOrigin.IncludeRootFolder != ListViewDestination.IncludeRootFolder)
            {
                lstProperties.Add("Include root folder");
            }
            if (ListViewOrigin.InlineEditModeEnabled != ListViewDestination.InlineEditModeEnabled)
            {
                lstProperties.Add("Inline edit mode enabled");
            }
            if (ListViewOrigin.IsItemsDisplayedPageByPage != ListViewDestination.IsItemsDisplayedPageByPage)
            {
                lstProperties.Add("Is items displayed page by page");
            }
            if (ListViewOrigin.IsPersonalView != ListViewDestination.IsPersonalView)
            {
                lstProperties.Add("Is personal view");
            }
            if (ListViewOrigin.IsReadOnlyView != ListViewDestination.IsReadOnlyView)
            {
                lstProperties.Add("Is readonly view");
            }
            if (ListViewOrigin.IsTabularView != ListViewDestination.IsTabularView)
            {
                lstProperties.Add("Is tabular view");
            }
            if (ListViewOrigin.IsViewModifiedInHTMLEditor != ListViewDestination.IsViewModifiedInHTMLEditor)
            {
                lstProperties.Add("Is view modified in HTML editor");
            }
            if (ListViewOrigin.IsViewSupportRecurrence != ListViewDestination.IsViewSupportRecurrence)
            {
                lstProperties.Add("Is view support recurrence");
            }
            if (ListViewOrigin.ItemsCanBeReordered != ListViewDestination.ItemsCanBeReordered)
            {
                lstProperties.Add("Items can be reordered");
            }
            // Counts are again compared as text: "3" against "3" is equal, and "3" against "03" is
            // reported.
            if (ListViewOrigin.JoinsCount != ListViewDestination.JoinsCount)
            {
                lstProperties.Add("Joins count");
            }
            if (ListViewOrigin.Method != ListViewDestination.Method)
            {
                lstProperties.Add("Method");
            }
            // MobileDefaultView is not compared before this check.
            if (ListViewOrigin.MobileItemLimit != ListViewDestination.MobileItemLimit)
            {
                lstProperties.Add("Mobile item limit");
            }
            if (ListViewOrigin.MobileSimpleViewField != ListViewDestination.MobileSimpleViewField)
            {
                lstProperties.Add("Mobile simple view field");
            }
            // MobileUrl is not compared before this check.
            if (ListViewOrigin.MobileView != ListViewDestination.MobileView)
            {
                lstProperties.Add("Mobile view");
            }
            if (ListViewOrigin.RequiresClientIntegration != ListViewDestination.RequiresClientIntegration)
            {
                lstProperties.Add("Requires client integration");
            }
            if (ListViewOrigin.RowLimit != ListViewDestination.RowLimit)
            {
                lstProperties.Add("Row limit");
            }
            if (ListViewOrigin.RowLimitExceeded != ListViewDestination.RowLimitExceeded)
            {
                lstProperties.Add("Row limit exceeded");
            }
            if (ListViewOrigin.Scope != ListViewDestination.Scope)
            {
                lstProperties.Add("Scope");
            }
            if (ListViewOrigin.ServerRelativeUrl != ListViewDestination.ServerRelativeUrl)
            {
                lstProperties.Add("Server relative URL");
            }
            if (ListViewOrigin.Threaded != ListViewDestination.Threaded)
            {
                lstProperties.Add("Threaded");
            }
            // Worked case: origin Title "All Items", destination "All items" differ only in case,
            // so "Title" is reported.
            if (ListViewOrigin.Title != ListViewDestination.Title)
            {
                lstProperties.Add("Title");
            }
            if (ListViewOrigin.ToolbarTemplateName != ListViewDestination.ToolbarTemplateName)
            {
                lstProperties.Add("Toolbar template name");
            }
            if (ListViewOrigin.ToolbarType != ListViewDestination.ToolbarType)
            {
                lstProperties.Add("Toolbar type");
            }
            if (ListViewOrigin.Type != ListViewDestination.Type)
            {
                lstProperties.Add("Type");
            }
            if (ListViewOrigin.TypeOfApplicationToEditView != ListViewDestination.TypeOfApplicationToEditView)
            {
                lstProperties.Add("Type of application to edit view");
            }
            if (ListViewOrigin.Url != ListViewDestination.Url)
            {
                lstProperties.Add("URL");
            }
            if (ListViewOrigin.XslLink != ListViewDestination.XslLink)
            {
                lstProperties.Add("XslLink");
            }
            // Same contract as GetDifference: a new, never-null list, empty when all 36 checked
            // properties are equal.
            return lstProperties;
        }

        /// <summary>
        /// Delegate type for a handler that takes one ListViewViewModel and returns nothing. Being
        /// nested, it is referenced as
        /// ListViewViewModelExtension.ListViewViewModelExtensionCallback.
        /// </summary>
        public delegate void ListViewViewModelExtensionCallback(
            ListViewViewModel ListViewSource
        );
    }
}
