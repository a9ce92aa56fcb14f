/*
 * Wraps one page-visit audit row for display. It assigns the web URL, web title, visited page URL,
 * time and visitor unchanged from the data model.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;


namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditPageVisitsView
    {
        public ReportAuditPageVisitsView(ReportAuditPageVisits AuditPageVisit)
        {
            try
            {
                // A null row leaves every string null and occurred at DateTime.MinValue.
                if (AuditPageVisit != null)
                {
                    web_URL = AuditPageVisit.web_URL;
                    web_Title = AuditPageVisit.web_Title;
                    page_Url = AuditPageVisit.page_Url;
                    occurred = AuditPageVisit.occurred;
                    performed_By = AuditPageVisit.performed_By;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("Web Url")]
        public string web_URL { get; set; }
        [DisplayName("Web Title")]
        public string web_Title { get; set; }
        /// <summary>
        /// Assigned from the source's page_Url, separately from web_URL, so one row ties a single
        /// page to its site.
        /// </summary>
        [DisplayName("Page URL")]
        public string page_Url { get; set; }
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }

    }
}
