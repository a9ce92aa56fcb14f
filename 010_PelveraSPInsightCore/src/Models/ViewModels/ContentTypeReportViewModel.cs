/*
 * Builds a flat display model of one site content type from a SiteContentTypeReport. It copies
 * thirty-one fields one to one into string properties whose DisplayName attributes give readable
 * column headers. The constructor does no null check. A null argument, or a getter that throws,
 * lands in the catch, is written to the error log, and leaves the properties not yet assigned
 * null. The object is still constructed and returned to the caller in that case.
 */
using System;
using Pelvera.SPInsight.Core.Models.DataModels;
using static Pelvera.Windows.Application.Logging.ErrorLog;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class ContentTypeReportViewModel
    {
        public ContentTypeReportViewModel(SiteContentTypeReport webContentType)
        {
            try
            {
                // Assignments run in this order, so an exception on one field leaves it and every
                // later one null. The two URLs come first and survive a failure further down.
                SiteCollectionUrl = webContentType.SiteCollectionUrl;
                SiteUrl = webContentType.SiteUrl;
                Name = webContentType.Name;
                DescriptionResource = webContentType.DescriptionResource;
                DisplayFormTemplateName = webContentType.DisplayFormTemplateName;
                DisplayFormUrl = webContentType.DisplayFormUrl;
                DocumentTemplate = webContentType.DocumentTemplate;
                DocumentTemplateUrl = webContentType.DocumentTemplateUrl;
                EditFormTemplateName = webContentType.EditFormTemplateName;
                EditFormUrl = webContentType.EditFormUrl;
                // EventReceivers, FieldLinksCount and WorkflowAssociationsCount arrive as single
                // strings, so receivers and counts are shown as text, not as collections or
                // numbers.
                EventReceivers = webContentType.EventReceivers;
                FeatureId = webContentType.FeatureId;
                FieldLinksCount = webContentType.FieldLinksCount;
                Hidden = webContentType.Hidden;
                JSLink = webContentType.JSLink;
                MobileDisplayFormUrl = webContentType.MobileDisplayFormUrl;
                MobileEditFormUrl = webContentType.MobileEditFormUrl;
                MobileNewFormUrl = webContentType.MobileNewFormUrl;
                NameResource = webContentType.NameResource;
                NewDocumentControl = webContentType.NewDocumentControl;
                NewFormTemplateName = webContentType.NewFormTemplateName;
                NewFormUrl = webContentType.NewFormUrl;
                // Parent and ParentWeb are copied as strings, so the model holds no reference back
                // to the parent content type or web objects.
                Parent = webContentType.Parent;
                ParentWeb = webContentType.ParentWeb;
                ReadOnly = webContentType.ReadOnly;
                RequireClientRenderingOnNew = webContentType.RequireClientRenderingOnNew;
                ResourceFolder = webContentType.ResourceFolder;
                Scope = webContentType.Scope;
                Sealed = webContentType.Sealed;
                Version = webContentType.Version;
                WorkflowAssociationsCount = webContentType.WorkflowAssociationsCount;
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("ContentTypeViewModel", "ContentTypeViewModel(SiteContentTypeReport)", ex);
            }
        }

        /// <summary>
        /// Properties with a DisplayName show that label as the header. Those without one, such as
        /// Name, Hidden or Scope, fall back to the property name itself.
        /// </summary>
        [System.ComponentModel.DisplayName("Site Collection Url")]
        public string SiteCollectionUrl { get; set; }

        [System.ComponentModel.DisplayName("Site Url")]
        public string SiteUrl { get; set; }

        public string Name { get; set; }

        public string Id { get; set; }

        public string Description { get; set; }

        [System.ComponentModel.DisplayName("Description resource")]
        public string DescriptionResource { get; set; }

        [System.ComponentModel.DisplayName("Display form template name")]
        public string DisplayFormTemplateName { get; set; }

        [System.ComponentModel.DisplayName("Display form url")]
        public string DisplayFormUrl { get; set; }

        [System.ComponentModel.DisplayName("Document template")]
        public string DocumentTemplate { get; set; }

        [System.ComponentModel.DisplayName("Document template url")]
        public string DocumentTemplateUrl { get; set; }

        [System.ComponentModel.DisplayName("Edit form template name")]
        public string EditFormTemplateName { get; set; }

        [System.ComponentModel.DisplayName("Edit form url")]
        public string EditFormUrl { get; set; }

        [System.ComponentModel.DisplayName("Event receivers")]
        public string EventReceivers { get; set; }

        [System.ComponentModel.DisplayName("Feature ID")]
        public string FeatureId { get; set; }

        /// <summary>
        /// A count held as text, so string comparison orders this column character by character:
        /// "10" sorts before "9".
        /// </summary>
        [System.ComponentModel.DisplayName("Field links count")]
        public string FieldLinksCount { get; set; }

        public string Hidden { get; set; }

        public string JSLink { get; set; }

        [System.ComponentModel.DisplayName("Mobile display form url")]
        public string MobileDisplayFormUrl { get; set; }

        [System.ComponentModel.DisplayName("Mobile edit form url")]
        public string MobileEditFormUrl { get; set; }

        [System.ComponentModel.DisplayName("Mobile new form url")]
        public string MobileNewFormUrl { get; set; }

        [System.ComponentModel.DisplayName("Name resource")]
        public string NameResource { get; set; }

        [System.ComponentModel.DisplayName("New document control")]
        public string NewDocumentControl { get; set; }

        [System.ComponentModel.DisplayName("New form template name")]
        public string NewFormTemplateName { get; set; }

        [System.ComponentModel.DisplayName("Newform url")]
        public string NewFormUrl { get; set; }

        public string Parent { get; set; }

        [System.ComponentModel.DisplayName("Parent web")]
        public string ParentWeb { get; set; }

        public string ReadOnly { get; set; }

        [System.ComponentModel.DisplayName("Require client rendering on new")]
        public string RequireClientRenderingOnNew { get; set; }

        [System.ComponentModel.DisplayName("Resource folder")]
        public string ResourceFolder { get; set; }

        public string Scope { get; set; }

        public string Sealed { get; set; }

        /// <summary>
        /// Version is a string here, unlike the int Version of the configuration report views, so
        /// it is null rather than 0 when nothing was copied.
        /// </summary>
        public string Version { get; set; }

        /// <summary>
        /// A text count like FieldLinksCount, so any arithmetic needs parsing first.
        /// </summary>
        [System.ComponentModel.DisplayName("WorkflowAssociations count")]
        public string WorkflowAssociationsCount { get; set; }
    }
}
