/*
 * Defines two report rows built from the same web-part page security record, with captions from
 * DisplayName attributes. ReportWebPartPagesSecurityView copies four string columns.
 * ReportWebPartPagesSecurityView2007 copies the first three, leaving out the contributors-editing
 * setting. Both constructors skip copying when the record is null and swallow any exception raised
 * while copying.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportWebPartPagesSecurityView
    {
        public ReportWebPartPagesSecurityView(DataModels.AuditReports.ReportWebPartPagesSecurity WebPartPages)
        {
            try
            {
                if (WebPartPages != null)
                {
                    this.web_Application = WebPartPages.web_Application;
                    this.allow_Web_Parts_To_Communicate = WebPartPages.allow_Web_Parts_To_Communicate;
                    this.allow_Access_To_Web_Part_Catalog = WebPartPages.allow_Access_To_Web_Part_Catalog;
                    // This source member starts with a capital letter, unlike the three before it,
                    // so its casing must match the data model exactly.
                    this.Allow_Contributors_To_Edit_Scriptable_Web_Parts = WebPartPages.Allow_Contributors_To_Edit_Scriptable_Web_Parts;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Web Application")]
        public string web_Application { get; set; }

        [DisplayName("Allow WebParts To Communicate")]
        public string allow_Web_Parts_To_Communicate { get; set; }

        [DisplayName("Allow Access To WebPart Catalog")]
        public string allow_Access_To_Web_Part_Catalog { get; set; }

        [DisplayName("Allow Contributors To Edit Scriptable Web Parts")]
        public string Allow_Contributors_To_Edit_Scriptable_Web_Parts { get; set; }
    }

    /// <summary>
    /// Reads the same source type as the full view. Allow_Contributors_To_Edit_Scriptable_Web_Parts
    /// is never read here, so that setting is absent from rows built with this class.
    /// </summary>
    public class ReportWebPartPagesSecurityView2007
    {
        public ReportWebPartPagesSecurityView2007(DataModels.AuditReports.ReportWebPartPagesSecurity WebPartPages)
        {
            try
            {
                if (WebPartPages != null)
                {
                    this.web_Application = WebPartPages.web_Application;
                    this.allow_Web_Parts_To_Communicate = WebPartPages.allow_Web_Parts_To_Communicate;
                    this.allow_Access_To_Web_Part_Catalog = WebPartPages.allow_Access_To_Web_Part_Catalog;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Web Application")]
        public string web_Application { get; set; }

        [DisplayName("Allow WebParts To Communicate")]
        public string allow_Web_Parts_To_Communicate { get; set; }

        [DisplayName("Allow Access To WebPart Catalog")]
        public string allow_Access_To_Web_Part_Catalog { get; set; }
    }
}
