/*
 * Flattens a content type, taken from either a site-level or a list-level data model, into 27
 * string properties and compares two such snapshots. Both constructors copy the same fields the
 * same way, so a site content type and a list content type can be compared directly. GetDifference
 * returns readable labels for the fields that differ, filtered by the shared static selection
 * lists. It consults listSelectedProperties first, siteSelectedProperties only when that is null,
 * and every field when both are null. GetLiveDifference ignores the selection lists and always
 * checks all 27 fields, so callers set the static lists before calling GetDifference.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
namespace Pelvera.SPInsight.Core.Models.ViewModels
{
   /// <summary>
   /// Properties that carry a DisplayName attribute show that text in any component that reads
   /// System.ComponentModel metadata, and the rest show their property name. Every property is a
   /// string, so counts and flags are carried and compared as text.
   /// </summary>
   public class ContentTypeViewModel
    {
       /// <summary>
       /// Holds C# property names such as "DisplayFormUrl", not display labels, and GetDifference
       /// checks only the names it contains. When non-null it takes precedence over
       /// siteSelectedProperties even if it is empty, and an empty list then makes GetDifference
       /// report nothing. Being static, one value is shared by every caller and persists until
       /// reassigned.
       /// </summary>
       public static List<string> listSelectedProperties;
       /// <summary>
       /// GetDifference reads this fallback selection only while listSelectedProperties is null,
       /// and it uses the same name format and the same process-wide sharing. To make GetDifference
       /// use it, listSelectedProperties must be set back to null first.
       /// </summary>
       public static List<string> siteSelectedProperties;
        /// <summary>
        /// SiteContentType Constructor
        /// </summary>
        public ContentTypeViewModel( Models.DataModels.SiteContentType webContentType)
        {
            // Any exception during copying is written to the error log and swallowed, so
            // construction never throws. An instance can therefore come back with only the fields
            // assigned before the exception.
            try
            {
                // A null source is not an error: the object is created with every property left
                // null. Comparing two such objects reports no differences, because null equals
                // null under string comparison.
                if (webContentType != null)
                {
                    // The list constructor mirrors these 27 assignments one for one. A new
                    // property must be added here, there, in each branch of GetDifference and in
                    // GetLiveDifference, or it will never be compared.
                    this.Name = webContentType.Name;
                    this.Description = webContentType.Description;
                    this.DisplayFormTemplateName = webContentType.DisplayFormTemplateName;
                    this.DisplayFormUrl = webContentType.DisplayFormUrl;
                    this.DocumentTemplate = webContentType.DocumentTemplate;
                    this.DocumentTemplateUrl = webContentType.DocumentTemplateUrl;
                    this.EditFormTemplateName = webContentType.EditFormTemplateName;
                    this.EditFormUrl = webContentType.EditFormUrl;
                    // The value lands in a string property, so both comparison methods treat the
                    // whole receiver value as one text.
                    this.EventReceivers = webContentType.EventReceivers;
                    this.FeatureId = webContentType.FeatureId;
                    // Both count fields are stored as text, so later comparisons are textual, not
                    // numeric.
                    this.FieldLinksCount = webContentType.FieldLinksCount;
                    this.Hidden = webContentType.Hidden;
                    this.JSLink = webContentType.JSLink;
                    this.MobileDisplayFormUrl = webContentType.MobileDisplayFormUrl;
                    this.MobileEditFormUrl = webContentType.MobileEditFormUrl;
                    this.MobileNewFormUrl = webContentType.MobileNewFormUrl;
                    this.NewDocumentControl = webContentType.NewDocumentControl;
                    this.NewFormTemplateName = webContentType.NewFormTemplateName;
                    this.NewFormUrl = webContentType.NewFormUrl;
                    this.Parent = webContentType.Parent;
                    this.ReadOnly = webContentType.ReadOnly;
                    this.RequireClientRenderingOnNew = webContentType.RequireClientRenderingOnNew;
                    this.ResourceFolder = webContentType.ResourceFolder;
                    this.Scope = webContentType.Scope;
                    this.Sealed = webContentType.Sealed;
                    this.Version = webContentType.Version;
                    this.WorkflowAssociationsCount = webContentType.WorkflowAssociationsCount;
                }
            }
            catch (Exception exp)
            {
                // The method label names the SiteContentType overload, which is what tells this
                // constructor's failures apart from the list constructor's in the log.
                Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeViewModel", "ContentTypeViewModel(SiteContentType)", exp);
            }
        }

        /// <summary>
        /// Performs the same copy as the SiteContentType constructor, but from a list-level content
        /// type. Because both fill identical string properties, a site type and a list type can be
        /// passed against each other to GetDifference or GetLiveDifference.
        /// </summary>
        public ContentTypeViewModel(Models.DataModels.ListContentType listContentType)
        {
            try
            {
                // Null input again yields an instance with all properties null rather than an
                // exception.
                if (listContentType != null)
                {
                    this.Name = listContentType.Name;
                    this.Description = listContentType.Description;
                    this.DisplayFormTemplateName = listContentType.DisplayFormTemplateName;
                    this.DisplayFormUrl = listContentType.DisplayFormUrl;
                    this.DocumentTemplate = listContentType.DocumentTemplate;
                    this.DocumentTemplateUrl = listContentType.DocumentTemplateUrl;
                    this.EditFormTemplateName = listContentType.EditFormTemplateName;
                    this.EditFormUrl = listContentType.EditFormUrl;
                    this.EventReceivers = listContentType.EventReceivers;
                    this.FeatureId = listContentType.FeatureId;
                    this.FieldLinksCount = listContentType.FieldLinksCount;
                    this.Hidden = listContentType.Hidden;
                    this.JSLink = listContentType.JSLink;
                    this.MobileDisplayFormUrl = listContentType.MobileDisplayFormUrl;
                    this.MobileEditFormUrl = listContentType.MobileEditFormUrl;
                    this.MobileNewFormUrl = listContentType.MobileNewFormUrl;
                    this.NewDocumentControl = listContentType.NewDocumentControl;
                    this.NewFormTemplateName = listContentType.NewFormTemplateName;
                    this.NewFormUrl = listContentType.NewFormUrl;
                    this.Parent = listContentType.Parent;
                    this.ReadOnly = listContentType.ReadOnly;
                    this.RequireClientRenderingOnNew = listContentType.RequireClientRenderingOnNew;
                    this.ResourceFolder = listContentType.ResourceFolder;
                    this.Scope = listContentType.Scope;
                    this.Sealed = listContentType.Sealed;
                    this.Version = listContentType.Version;
                    this.WorkflowAssociationsCount = listContentType.WorkflowAssociationsCount;
                }
            }
            catch (Exception exp)
            {
                // This method label names the ListContentType overload, distinguishing these log
                // entries from the site constructor's.
                Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeViewModel", "ContentTypeViewModel(ListContentType)", exp);
            }
        }

        //Property
        public string Name { get; set; }
        /// <summary>
        /// Properties without a DisplayName attribute (Name, Description, Hidden, JSLink, Parent,
        /// ReadOnly, Scope, Sealed, Version) show under their property names. Both comparison
        /// methods report them under those same names.
        /// </summary>
        public string Description { get; set; }
        /// <summary>
        /// GetLiveDifference reports each property under exactly its DisplayName text.
        /// GetDifference uses the same texts except for the two form template name labels, whose
        /// capitalization differs.
        /// </summary>
        [DisplayName("Display form template name")]
        public string DisplayFormTemplateName { get; set; }
        [DisplayName("Display form URL")]
        public string DisplayFormUrl { get; set; }
        [DisplayName("Document template")]
        public string DocumentTemplate { get; set; }
        [DisplayName("Document template URL")]
        public string DocumentTemplateUrl { get; set; }
        /// <summary>
        /// GetLiveDifference reports this property as "Edit form template Name", matching this
        /// attribute, while GetDifference reports "Edit form template name".
        /// </summary>
        [DisplayName("Edit form template Name")]
        public string EditFormTemplateName { get; set; }
        [DisplayName("Edit form URL")]
        public string EditFormUrl { get; set; }
        [DisplayName("Event receivers")]
        public string EventReceivers { get; set; }
        [DisplayName("Feature ID")]
        public string FeatureId { get; set; }
        /// <summary>
        /// This count is held as text and compared with string inequality, so "5" and "05" count as
        /// different. Equal numbers count as equal only when written the same way.
        /// </summary>
        [DisplayName("Field links count")]
        public string FieldLinksCount { get; set; }
        /// <summary>
        /// Flags such as Hidden, ReadOnly and Sealed are strings too. String comparison here is
        /// ordinal and case-sensitive, so "True" against "true" is reported as a change.
        /// </summary>
        public string Hidden { get; set; }
        public string JSLink { get; set; }
        [DisplayName("Mobile display form URL")]
        public string MobileDisplayFormUrl { get; set; }
        [DisplayName("Mobile edit form URL")]
        public string MobileEditFormUrl { get; set; }
        [DisplayName("Mobile new form URL")]
        public string MobileNewFormUrl { get; set; }
        [DisplayName("New document control")]
        public string NewDocumentControl { get; set; }
        [DisplayName("New form template name")]
        public string NewFormTemplateName { get; set; }
        /// <summary>
        /// The attribute text "Newform URL" is also the exact label both comparison methods emit
        /// for NewFormUrl.
        /// </summary>
        [DisplayName("Newform URL")]
        public string NewFormUrl { get; set; }
        public string Parent { get; set; }
        public string ReadOnly { get; set; }
        [DisplayName("Require client rendering on new")]
        public string RequireClientRenderingOnNew { get; set; }
        [DisplayName("Resource folder")]
        public string ResourceFolder { get; set; }
        public string Scope { get; set; }
        public string Sealed { get; set; }
        public string Version { get; set; }
        /// <summary>
        /// Both comparison methods emit this label, "WorkflowAssociations count", verbatim for the
        /// property.
        /// </summary>
        [DisplayName("WorkflowAssociations count")]
        public string WorkflowAssociationsCount { get; set; }
    }


    /// <summary>
    /// Both helpers compare two ContentTypeViewModel instances and return a new list of labels,
    /// ordered alphabetically by property name. Each label appears at most once, and the list is
    /// empty when nothing differs.
    /// </summary>
    public static class ContentTypeViewModelExtension
    {
        /// <summary>
        /// Delegate type for a callback that receives a single ContentTypeViewModel and returns
        /// nothing.
        /// </summary>
        public delegate void ContentTypeViewModelExtensionCallback(ContentTypeViewModel ContentTypeSource);

        /// <summary>
        /// Extension for GetDifference View Model
        /// </summary>
        /// <param name="ContentTypeOrigin">Origin ContentTypieViewModel</param>
        /// <param name="ContentTypeDestination">Destination ContentTypeViewModel</param>
        public static List<string> GetDifference(this ContentTypeViewModel ContentTypeOrigin, ContentTypeViewModel ContentTypeDestination)
        {
            // The list is built fresh on every call, so the caller owns it. A null argument throws
            // NullReferenceException as soon as one of its properties is read. Under a selection
            // list that names no property, no property is read, so no exception occurs.
            List<string> difference = new List<string>();
            // The branch depends only on which static list is non-null, not on its contents. A
            // non-null but empty listSelectedProperties still wins and yields an empty result, and
            // siteSelectedProperties is then never read.
            if (ContentTypeViewModel.listSelectedProperties != null)
            {
                // Each check tests membership before comparing, and because && short-circuits,
                // unselected properties are never read. Names match exactly and case-sensitively,
                // so an entry "description" selects nothing. Example: with selection
                // ["Description"], Description "A" vs "B" and Name "X" vs "Y", the result is
                // ["Description"] only.
                if (ContentTypeViewModel.listSelectedProperties.Contains("Description") && ContentTypeOrigin.Description != ContentTypeDestination.Description)
                {
                    difference.Add("Description");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("DisplayFormTemplateName") && ContentTypeOrigin.DisplayFormTemplateName != ContentTypeDestination.DisplayFormTemplateName)
                {
                    // GetDifference spells this label "Display form template Name". The attribute
                    // and GetLiveDifference use "Display form template name", so code matching
                    // labels from both methods must allow for the difference.
                    difference.Add("Display form template Name");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("DisplayFormUrl") && ContentTypeOrigin.DisplayFormUrl != ContentTypeDestination.DisplayFormUrl)
                {
                    difference.Add("Display form URL");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("DocumentTemplate") && ContentTypeOrigin.DocumentTemplate != ContentTypeDestination.DocumentTemplate)
                {
                    difference.Add("Document template");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("DocumentTemplateUrl") && ContentTypeOrigin.DocumentTemplateUrl != ContentTypeDestination.DocumentTemplateUrl)
                {
                    difference.Add("Document template URL");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("EditFormTemplateName") && ContentTypeOrigin.EditFormTemplateName != ContentTypeDestination.EditFormTemplateName)
                {
                    // This label is "Edit form template name", the reverse of the capitalization
                    // used by the attribute and by GetLiveDifference.
                    difference.Add("Edit form template name");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("EditFormUrl") && ContentTypeOrigin.EditFormUrl != ContentTypeDestination.EditFormUrl)
                {
                    difference.Add("Edit form URL");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("EventReceivers") && ContentTypeOrigin.EventReceivers != ContentTypeDestination.EventReceivers)
                {
                    difference.Add("Event receivers");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("FeatureId") && ContentTypeOrigin.FeatureId != ContentTypeDestination.FeatureId)
                {
                    difference.Add("Feature ID");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("FieldLinksCount") && ContentTypeOrigin.FieldLinksCount != ContentTypeDestination.FieldLinksCount)
                {
                    difference.Add("Field links count");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("Hidden") && ContentTypeOrigin.Hidden != ContentTypeDestination.Hidden)
                {
                    difference.Add("Hidden");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("JSLink") && ContentTypeOrigin.JSLink != ContentTypeDestination.JSLink)
                {
                    difference.Add("JSLink");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("MobileDisplayFormUrl") && ContentTypeOrigin.MobileDisplayFormUrl != ContentTypeDestination.MobileDisplayFormUrl)
                {
                    difference.Add("Mobile display form URL");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("MobileEditFormUrl") && ContentTypeOrigin.MobileEditFormUrl != ContentTypeDestination.MobileEditFormUrl)
                {
                    difference.Add("Mobile edit form URL");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("MobileNewFormUrl") && ContentTypeOrigin.MobileNewFormUrl != ContentTypeDestination.MobileNewFormUrl)
                {
                    difference.Add("Mobile new form URL");
                }
                // Name is checked in its alphabetical position, so a renamed content type shows
                // "Name" after any mobile form URL labels in the result.
                if (ContentTypeViewModel.listSelectedProperties.Contains("Name") && ContentTypeOrigin.Name != ContentTypeDestination.Name)
                {
                    difference.Add("Name");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("NewDocumentControl") && ContentTypeOrigin.NewDocumentControl != ContentTypeDestination.NewDocumentControl)
                {
                    difference.Add("New document control");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("NewFormTemplateName") && ContentTypeOrigin.NewFormTemplateName != ContentTypeDestination.NewFormTemplateName)
                {
                    difference.Add("New form template name");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("NewFormUrl") && ContentTypeOrigin.NewFormUrl != ContentTypeDestination.NewFormUrl)
                {
                    difference.Add("Newform URL");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("Parent") && ContentTypeOrigin.Parent != ContentTypeDestination.Parent)
                {
                    difference.Add("Parent");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("ReadOnly") && ContentTypeOrigin.ReadOnly != ContentTypeDestination.ReadOnly)
                {
                    difference.Add("ReadOnly");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("RequireClientRenderingOnNew") && ContentTypeOrigin.RequireClientRenderingOnNew != ContentTypeDestination.RequireClientRenderingOnNew)
                {
                    difference.Add("Require client rendering on new");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("ResourceFolder") && ContentTypeOrigin.ResourceFolder != ContentTypeDestination.ResourceFolder)
                {
                    difference.Add("Resource folder");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("Scope") && ContentTypeOrigin.Scope != ContentTypeDestination.Scope)
                {
                    difference.Add("Scope");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("Sealed") && ContentTypeOrigin.Sealed != ContentTypeDestination.Sealed)
                {
                    difference.Add("Sealed");
                }
                if (ContentTypeViewModel.listSelectedProperties.Contains("Version") && ContentTypeOrigin.Version != ContentTypeDestination.Version)
                {
                    difference.Add("Version");
                }
                // This is the last check of the list branch, and the else-if chain means no
                // site-selection check follows, even when nothing matched.
                if (ContentTypeViewModel.listSelectedProperties.Contains("WorkflowAssociationsCount") && ContentTypeOrigin.WorkflowAssociationsCount != ContentTypeDestination.WorkflowAssociationsCount)
                {
                    difference.Add("WorkflowAssociations count");
                }
            }
            else if (ContentTypeViewModel.siteSelectedProperties != null)
            {
                // Example: with siteSelectedProperties ["Hidden","Version"], Hidden "False" vs
                // "True" and Version "1" vs "1", the result is ["Hidden"]. An empty site list
                // returns an empty result.
                if (ContentTypeViewModel.siteSelectedProperties.Contains("Description") && ContentTypeOrigin.Description != ContentTypeDestination.Description)
                {
                    difference.Add("Description");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("DisplayFormTemplateName") && ContentTypeOrigin.DisplayFormTemplateName != ContentTypeDestination.DisplayFormTemplateName)
                {
                    // This branch uses the same "Display form template Name" capitalization as the
                    // list branch, so both selection modes produce identical labels.
                    difference.Add("Display form template Name");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("DisplayFormUrl") && ContentTypeOrigin.DisplayFormUrl != ContentTypeDestination.DisplayFormUrl)
                {
                    difference.Add("Display form URL");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("DocumentTemplate") && ContentTypeOrigin.DocumentTemplate != ContentTypeDestination.DocumentTemplate)
                {
                    difference.Add("Document template");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("DocumentTemplateUrl") && ContentTypeOrigin.DocumentTemplateUrl != ContentTypeDestination.DocumentTemplateUrl)
                {
                    difference.Add("Document template URL");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("EditFormTemplateName") && ContentTypeOrigin.EditFormTemplateName != ContentTypeDestination.EditFormTemplateName)
                {
                    difference.Add("Edit form template name");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("EditFormUrl") && ContentTypeOrigin.EditFormUrl != ContentTypeDestination.EditFormUrl)
                {
                    difference.Add("Edit form URL");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("EventReceivers") && ContentTypeOrigin.EventReceivers != ContentTypeDestination.EventReceivers)
                {
                    difference.Add("Event receivers");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("FeatureId") && ContentTypeOrigin.FeatureId != ContentTypeDestination.FeatureId)
                {
                    difference.Add("Feature ID");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("FieldLinksCount") && ContentTypeOrigin.FieldLinksCount != ContentTypeDestination.FieldLinksCount)
                {
                    difference.Add("Field links count");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("Hidden") && ContentTypeOrigin.Hidden != ContentTypeDestination.Hidden)
                {
                    difference.Add("Hidden");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("JSLink") && ContentTypeOrigin.JSLink != ContentTypeDestination.JSLink)
                {
                    difference.Add("JSLink");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("MobileDisplayFormUrl") && ContentTypeOrigin.MobileDisplayFormUrl != ContentTypeDestination.MobileDisplayFormUrl)
                {
                    difference.Add("Mobile display form URL");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("MobileEditFormUrl") && ContentTypeOrigin.MobileEditFormUrl != ContentTypeDestination.MobileEditFormUrl)
                {
                    difference.Add("Mobile edit form URL");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("MobileNewFormUrl") && ContentTypeOrigin.MobileNewFormUrl != ContentTypeDestination.MobileNewFormUrl)
                {
                    difference.Add("Mobile new form URL");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("Name") && ContentTypeOrigin.Name != ContentTypeDestination.Name)
                {
                    difference.Add("Name");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("NewDocumentControl") && ContentTypeOrigin.NewDocumentControl != ContentTypeDestination.NewDocumentControl)
                {
                    difference.Add("New document control");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("NewFormTemplateName") && ContentTypeOrigin.NewFormTemplateName != ContentTypeDestination.NewFormTemplateName)
                {
                    difference.Add("New form template name");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("NewFormUrl") && ContentTypeOrigin.NewFormUrl != ContentTypeDestination.NewFormUrl)
                {
                    difference.Add("Newform URL");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("Parent") && ContentTypeOrigin.Parent != ContentTypeDestination.Parent)
                {
                    difference.Add("Parent");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("ReadOnly") && ContentTypeOrigin.ReadOnly != ContentTypeDestination.ReadOnly)
                {
                    difference.Add("ReadOnly");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("RequireClientRenderingOnNew") && ContentTypeOrigin.RequireClientRenderingOnNew != ContentTypeDestination.RequireClientRenderingOnNew)
                {
                    difference.Add("Require client rendering on new");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("ResourceFolder") && ContentTypeOrigin.ResourceFolder != ContentTypeDestination.ResourceFolder)
                {
                    difference.Add("Resource folder");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("Scope") && ContentTypeOrigin.Scope != ContentTypeDestination.Scope)
                {
                    difference.Add("Scope");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("Sealed") && ContentTypeOrigin.Sealed != ContentTypeDestination.Sealed)
                {
                    difference.Add("Sealed");
                }
                if (ContentTypeViewModel.siteSelectedProperties.Contains("Version") && ContentTypeOrigin.Version != ContentTypeDestination.Version)
                {
                    difference.Add("Version");
                }
                // The selection entry must be the property name "WorkflowAssociationsCount", while
                // the label added is the display text with a space.
                if (ContentTypeViewModel.siteSelectedProperties.Contains("WorkflowAssociationsCount") && ContentTypeOrigin.WorkflowAssociationsCount != ContentTypeDestination.WorkflowAssociationsCount)
                {
                    difference.Add("WorkflowAssociations count");
                }
            }
            else
            {
                // With both selection lists null, every property is compared, giving the same
                // checks as GetLiveDifference. Only the two form template name labels differ in
                // capitalization.
                if (ContentTypeOrigin.Description != ContentTypeDestination.Description)
                {
                    difference.Add("Description");
                }
                if (ContentTypeOrigin.DisplayFormTemplateName != ContentTypeDestination.DisplayFormTemplateName)
                {
                    difference.Add("Display form template Name");
                }
                if (ContentTypeOrigin.DisplayFormUrl != ContentTypeDestination.DisplayFormUrl)
                {
                    difference.Add("Display form URL");
                }
                if (ContentTypeOrigin.DocumentTemplate != ContentTypeDestination.DocumentTemplate)
                {
                    difference.Add("Document template");
                }
                if (ContentTypeOrigin.DocumentTemplateUrl != ContentTypeDestination.DocumentTemplateUrl)
                {
                    difference.Add("Document template URL");
                }
                if (ContentTypeOrigin.EditFormTemplateName != ContentTypeDestination.EditFormTemplateName)
                {
                    difference.Add("Edit form template name");
                }
                if (ContentTypeOrigin.EditFormUrl != ContentTypeDestination.EditFormUrl)
                {
                    difference.Add("Edit form URL");
                }
                if (ContentTypeOrigin.EventReceivers != ContentTypeDestination.EventReceivers)
                {
                    difference.Add("Event receivers");
                }
                if (ContentTypeOrigin.FeatureId != ContentTypeDestination.FeatureId)
                {
                    difference.Add("Feature ID");
                }
                if (ContentTypeOrigin.FieldLinksCount != ContentTypeDestination.FieldLinksCount)
                {
                    difference.Add("Field links count");
                }
                if (ContentTypeOrigin.Hidden != ContentTypeDestination.Hidden)
                {
                    difference.Add("Hidden");
                }
                if (ContentTypeOrigin.JSLink != ContentTypeDestination.JSLink)
                {
                    difference.Add("JSLink");
                }
                if (ContentTypeOrigin.MobileDisplayFormUrl != ContentTypeDestination.MobileDisplayFormUrl)
                {
                    difference.Add("Mobile display form URL");
                }
                if (ContentTypeOrigin.MobileEditFormUrl != ContentTypeDestination.MobileEditFormUrl)
                {
                    difference.Add("Mobile edit form URL");
                }
                if (ContentTypeOrigin.MobileNewFormUrl != ContentTypeDestination.MobileNewFormUrl)
                {
                    difference.Add("Mobile new form URL");
                }
                if (ContentTypeOrigin.Name != ContentTypeDestination.Name)
                {
                    difference.Add("Name");
                }
                if (ContentTypeOrigin.NewDocumentControl != ContentTypeDestination.NewDocumentControl)
                {
                    difference.Add("New document control");
                }
                if (ContentTypeOrigin.NewFormTemplateName != ContentTypeDestination.NewFormTemplateName)
                {
                    difference.Add("New form template name");
                }
                if (ContentTypeOrigin.NewFormUrl != ContentTypeDestination.NewFormUrl)
                {
                    difference.Add("Newform URL");
                }
                if (ContentTypeOrigin.Parent != ContentTypeDestination.Parent)
                {
                    difference.Add("Parent");
                }
                if (ContentTypeOrigin.ReadOnly != ContentTypeDestination.ReadOnly)
                {
                    difference.Add("ReadOnly");
                }
                if (ContentTypeOrigin.RequireClientRenderingOnNew != ContentTypeDestination.RequireClientRenderingOnNew)
                {
                    difference.Add("Require client rendering on new");
                }
                if (ContentTypeOrigin.ResourceFolder != ContentTypeDestination.ResourceFolder)
                {
                    difference.Add("Resource folder");
                }
                if (ContentTypeOrigin.Scope != ContentTypeDestination.Scope)
                {
                    difference.Add("Scope");
                }
                if (ContentTypeOrigin.Sealed != ContentTypeDestination.Sealed)
                {
                    difference.Add("Sealed");
                }
                if (ContentTypeOrigin.Version != ContentTypeDestination.Version)
                {
                    difference.Add("Version");
                }
                if (ContentTypeOrigin.WorkflowAssociationsCount != ContentTypeDestination.WorkflowAssociationsCount)
                {
                    difference.Add("WorkflowAssociations count");
                }
            }
            // All three branches end here, with labels in the order of the checks. An empty list
            // means no selected property differs.
            return difference;
        }
        /// <summary>
        /// Extension to GetLiveDifference
        /// </summary>
        /// <param name="ContentTypeOrigin">Origin ContentTypieViewModel</param>
        /// <param name="ContentTypeDestination">Destination ContentTypieViewModel</param>
        public static List<string> GetLiveDifference(this ContentTypeViewModel ContentTypeOrigin, ContentTypeViewModel ContentTypeDestination)
        {
            // Unlike GetDifference, this method never consults the static selection lists, so the
            // result is the same whatever they hold. Both arguments must be non-null, because the
            // first check already reads a property of each.
            List<string> difference = new List<string>();
            // String inequality is ordinal and null-aware: null vs null counts as equal, while
            // null vs "" counts as different.
            if (ContentTypeOrigin.Description != ContentTypeDestination.Description)
            {
                difference.Add("Description");
            }
            if (ContentTypeOrigin.DisplayFormTemplateName != ContentTypeDestination.DisplayFormTemplateName)
            {
                // This label matches the DisplayName attribute of DisplayFormTemplateName; every
                // label in this method matches its property's display text.
                difference.Add("Display form template name");
            }
            if (ContentTypeOrigin.DisplayFormUrl != ContentTypeDestination.DisplayFormUrl)
            {
                difference.Add("Display form URL");
            }
            if (ContentTypeOrigin.DocumentTemplate != ContentTypeDestination.DocumentTemplate)
            {
                difference.Add("Document template");
            }
            if (ContentTypeOrigin.DocumentTemplateUrl != ContentTypeDestination.DocumentTemplateUrl)
            {
                difference.Add("Document template URL");
            }
            if (ContentTypeOrigin.EditFormTemplateName != ContentTypeDestination.EditFormTemplateName)
            {
                difference.Add("Edit form template Name");
            }
            if (ContentTypeOrigin.EditFormUrl != ContentTypeDestination.EditFormUrl)
            {
                difference.Add("Edit form URL");
            }
            if (ContentTypeOrigin.EventReceivers != ContentTypeDestination.EventReceivers)
            {
                difference.Add("Event receivers");
            }
            // The checks go from EventReceivers to FeatureId and then to FieldLinksCount, so the
            // result can contain "Feature ID".
            if (ContentTypeOrigin.FeatureId != ContentTypeDestination.FeatureId)
            {
                difference.Add("Feature ID");
            }
            if (ContentTypeOrigin.FieldLinksCount != ContentTypeDestination.FieldLinksCount)
            {
                difference.Add("Field links count");
            }
            if (ContentTypeOrigin.Hidden != ContentTypeDestination.Hidden)
            {
                difference.Add("Hidden");
            }
            if (ContentTypeOrigin.JSLink != ContentTypeDestination.JSLink)
            {
                difference.Add("JSLink");
            }
            if (ContentTypeOrigin.MobileDisplayFormUrl != ContentTypeDestination.MobileDisplayFormUrl)
            {
                difference.Add("Mobile display form URL");
            }
            if (ContentTypeOrigin.MobileEditFormUrl != ContentTypeDestination.MobileEditFormUrl)
            {
                difference.Add("Mobile edit form URL");
            }
            if (ContentTypeOrigin.MobileNewFormUrl != ContentTypeDestination.MobileNewFormUrl)
            {
                difference.Add("Mobile new form URL");
            }
            if (ContentTypeOrigin.Name != ContentTypeDestination.Name)
            {
                difference.Add("Name");
            }
            if (ContentTypeOrigin.NewDocumentControl != ContentTypeDestination.NewDocumentControl)
            {
                difference.Add("New document control");
            }
            if (ContentTypeOrigin.NewFormTemplateName != ContentTypeDestination.NewFormTemplateName)
            {
                difference.Add("New form template name");
            }
            if (ContentTypeOrigin.NewFormUrl != ContentTypeDestination.NewFormUrl)
            {
                difference.Add("Newform URL");
            }
            if (ContentTypeOrigin.Parent != ContentTypeDestination.Parent)
            {
                difference.Add("Parent");
            }
            if (ContentTypeOrigin.ReadOnly != ContentTypeDestination.ReadOnly)
            {
                difference.Add("ReadOnly");
            }
            if (ContentTypeOrigin.RequireClientRenderingOnNew != ContentTypeDestination.RequireClientRenderingOnNew)
            {
                difference.Add("Require client rendering on new");
            }
            if (ContentTypeOrigin.ResourceFolder != ContentTypeDestination.ResourceFolder)
            {
                difference.Add("Resource folder");
            }
            if (ContentTypeOrigin.Scope != ContentTypeDestination.Scope)
            {
                difference.Add("Scope");
            }
            if (ContentTypeOrigin.Sealed != ContentTypeDestination.Sealed)
            {
                difference.Add("Sealed");
            }
            if (ContentTypeOrigin.Version != ContentTypeDestination.Version)
            {
                difference.Add("Version");
            }
            if (ContentTypeOrigin.WorkflowAssociationsCount != ContentTypeDestination.WorkflowAssociationsCount)
            {
                difference.Add("WorkflowAssociations count");
            }
            // Example: two snapshots that differ only in Name and Version return ["Name",
            // "Version"] in that order, and identical snapshots return an empty list.
            return difference;
        }
    }
}
