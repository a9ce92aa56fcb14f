using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A view of a scanned list.
    /// </summary>
    public partial class ListView
    {
        [Key]
        public int uniqueId { get; set; }
        public int JobId { get; set; }
        public string BaseViewID { get; set; }
        public string ColumnsUsedInThisView { get; set; }
        public string ContentApprovelType { get; set; }
        public string ContentTypeId { get; set; }
        public string DefaultView { get; set; }
        public string DefaultViewForContentType { get; set; }
        public string DocumentLevelInView { get; set; }
        public string FormatsCount { get; set; }
        public string Hidden { get; set; }
        public string ID { get; set; }
        public string ImageUrl { get; set; }
        public string IncludeRootFolder { get; set; }
        public string InlineEditModeEnabled { get; set; }
        public string IsItemsDisplayedPageByPage { get; set; }
        public string IsPersonalView { get; set; }
        public string IsReadOnlyView { get; set; }
        public string IsTabularView { get; set; }
        public string IsViewModifiedInHTMLEditor { get; set; }
        public string IsViewSupportRecurrence { get; set; }
        public string ItemsCanBeReordered { get; set; }
        public string JoinsCount { get; set; }
        public string Method { get; set; }
        public string MobileDefaultView { get; set; }
        public string MobileItemLimit { get; set; }
        public string MobileSimpleViewField { get; set; }
        public string MobileUrl { get; set; }
        public string MobileView { get; set; }
        public string RequiresClientIntegration { get; set; }
        public string RowLimit { get; set; }
        public string RowLimitExceeded { get; set; }
        public string Scope { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Threaded { get; set; }
        public string Title { get; set; }
        public string ToolbarTemplateName { get; set; }
        public string ToolbarType { get; set; }
        public string Type { get; set; }
        public string TypeOfApplicationToEditView { get; set; }
        public string Url { get; set; }
        public string XslLink { get; set; }

        public virtual List List { get; set; }
    }
}
