/*
 * Wraps one site content type report record in a flat object of string properties, whose
 * DisplayName attributes supply the labels shown for each column. The only constructor copies each
 * field of the data model across one by one inside a try block. A failure is logged rather than
 * thrown, so the caller always gets an object back. Nothing here validates or converts values;
 * whatever the data model holds, nulls included, passes through unchanged.
 */
using System.ComponentModel;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class SiteContentTypeReportViewModel
    {
        /// <summary>
        /// Copies thirty-five members in a fixed order. If sitecontentTypeReport is null, the first
        /// read throws a NullReferenceException, which the catch logs, leaving every property null.
        /// If a getter on the data model throws partway, properties assigned before that point keep
        /// their values and the rest stay null, so a half-filled object is possible.
        /// </summary>
        public SiteContentTypeReportViewModel(Core.Models.DataModels.SiteContentTypeReport sitecontentTypeReport)
        {
            try
            {
                // Each assignment compiles only because the source member converts implicitly to
                // string. Changing a data model member to another type means changing the matching
                // property here too.
                this.SiteUrl = sitecontentTypeReport.SiteUrl;
                this.SiteCollectionUrl = sitecontentTypeReport.SiteCollectionUrl;
                this.SiteCollectionID = sitecontentTypeReport.SiteCollectionID;
                this.ColumnReferences = sitecontentTypeReport.ColumnReferences;
                this.Description = sitecontentTypeReport.Description;
                this.DescriptionResource = sitecontentTypeReport.DescriptionResource;
                this.DisplayFormTemplateName = sitecontentTypeReport.DisplayFormTemplateName;
                this.DisplayFormUrl = sitecontentTypeReport.DisplayFormUrl;
                this.DocumentTemplate = sitecontentTypeReport.DocumentTemplate;
                this.DocumentTemplateUrl = sitecontentTypeReport.DocumentTemplateUrl;
                this.EditFormTemplateName = sitecontentTypeReport.EditFormTemplateName;
                this.EditFormUrl = sitecontentTypeReport.EditFormUrl;
                this.EventReceivers = sitecontentTypeReport.EventReceivers;
                this.FeatureId = sitecontentTypeReport.FeatureId;
                this.FieldLinksCount = sitecontentTypeReport.FieldLinksCount;
                this.Hidden = sitecontentTypeReport.Hidden;
                this.Id = sitecontentTypeReport.Id;
                this.JSLink = sitecontentTypeReport.JSLink;
                this.MobileDisplayFormUrl = sitecontentTypeReport.MobileDisplayFormUrl;
                this.MobileEditFormUrl = sitecontentTypeReport.MobileEditFormUrl;
                this.MobileNewFormUrl = sitecontentTypeReport.MobileNewFormUrl;
                this.Name = sitecontentTypeReport.Name;
                this.NameResource = sitecontentTypeReport.NameResource;
                this.NewDocumentControl = sitecontentTypeReport.NewDocumentControl;
                this.NewFormTemplateName = sitecontentTypeReport.NewFormTemplateName;
                this.NewFormUrl = sitecontentTypeReport.NewFormUrl;
                this.Parent = sitecontentTypeReport.Parent;
                this.ParentWeb = sitecontentTypeReport.ParentWeb;
                this.ReadOnly = sitecontentTypeReport.ReadOnly;
                this.RequireClientRenderingOnNew = sitecontentTypeReport.RequireClientRenderingOnNew;
                this.ResourceFolder = sitecontentTypeReport.ResourceFolder;
                this.Scope = sitecontentTypeReport.Scope;
                this.Sealed = sitecontentTypeReport.Sealed;
                this.Version = sitecontentTypeReport.Version;
                this.WorkflowAssociationsCount = sitecontentTypeReport.WorkflowAssociationsCount;
            }
            catch (System.Exception ex)
            {
               // Passes the class name as both the source and the method argument, then lets
               // construction finish normally; the exception is not rethrown.
               ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteContentTypeReportViewModel", "SiteContentTypeReportViewModel", ex);
            }
        }

        /// <summary>
        /// TypeDescriptor-based consumers such as property grids and data-bound columns show the
        /// DisplayName text, not the property name. The strings are used exactly as written,
        /// trailing spaces included, so any code that matches on label text must match them too.
        /// </summary>
        [DisplayName("Site Url ")]
        public string SiteUrl { get; set; }

        [DisplayName("SiteCollection Url ")]
        public string SiteCollectionUrl { get; set; }

        [DisplayName("SiteCollection Id ")]
        public string SiteCollectionID { get; set; }

        [DisplayName("Column References")]
        public string ColumnReferences { get; set; }

        [DisplayName("Description ")]
        public string Description { get; set; }

        [DisplayName("Description Resource ")]
        public string DescriptionResource { get; set; }

        [DisplayName("DisplayForm Template Name ")]
        public string DisplayFormTemplateName { get; set; }

        [DisplayName("DisplayForm Url")]
        public string DisplayFormUrl { get; set; }

        [DisplayName("DocumentTemplate")]
        public string DocumentTemplate { get; set; }

        [DisplayName("DocumentTemplate Url ")]
        public string DocumentTemplateUrl { get; set; }

        [DisplayName("EditForm Template Name")]
        public string EditFormTemplateName { get; set; }

        [DisplayName("EditForm Url ")]
        public string EditFormUrl { get; set; }

        [DisplayName("Event Receivers ")]
        public string EventReceivers { get; set; }

        [DisplayName("Feature Id ")]
        public string FeatureId { get; set; }

        /// <summary>
        /// FieldLinksCount and WorkflowAssociationsCount are counts held as strings, so any sorting
        /// or comparing of them is textual: "10" sorts before "9".
        /// </summary>
        [DisplayName("FieldLinksCount ")]
        public string FieldLinksCount { get; set; }

        /// <summary>
        /// Hidden, ReadOnly, Sealed and RequireClientRenderingOnNew are held as strings, so code
        /// reading them must parse the text rather than test a bool.
        /// </summary>
        [DisplayName("Hidden ")]
        public string Hidden { get; set; }

        [DisplayName("Id")]
        public string Id { get; set; }

        [DisplayName("JSLink ")]
        public string JSLink { get; set; }

        [DisplayName("Mobile DisplayForm Url")]
        public string MobileDisplayFormUrl { get; set; }

        [DisplayName("MobileEditForm Url")]
        public string MobileEditFormUrl { get; set; }

        [DisplayName("MobileNewForm Url ")]
        public string MobileNewFormUrl { get; set; }

        [DisplayName("Name")]
        public string Name { get; set; }

        [DisplayName("Name Resource ")]
        public string NameResource { get; set; }

        [DisplayName("NewDocument Control")]
        public string NewDocumentControl { get; set; }

        [DisplayName("NewFormTemplate Name")]
        public string NewFormTemplateName { get; set; }

        [DisplayName("NewForm Url")]
        public string NewFormUrl { get; set; }

        [DisplayName("Parent")]
        public string Parent { get; set; }

        [DisplayName("ParentWeb")]
        public string ParentWeb { get; set; }

        [DisplayName("ReadOnly")]
        public string ReadOnly { get; set; }

        [DisplayName("RequireClientRenderingOnNew")]
        public string RequireClientRenderingOnNew { get; set; }

        [DisplayName("Resource Folder")]
        public string ResourceFolder { get; set; }

        [DisplayName("Scope")]
        public string Scope { get; set; }

        [DisplayName("Sealed")]
        public string Sealed { get; set; }

        [DisplayName("Version")]
        public string Version { get; set; }

        [DisplayName("WorkflowAssociationsCount ")]
        public string WorkflowAssociationsCount { get; set; }

    }
}
