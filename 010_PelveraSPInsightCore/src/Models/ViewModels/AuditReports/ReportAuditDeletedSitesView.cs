/*
 * Maps one deleted-site audit row onto a display object with properties labelled by DisplayName
 * attributes. The constructor assigns the web URL, web title, deleted site, occurrence time and
 * actor from the same-named source members. No value is converted on the way.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditDeletedSitesView
    {
        public ReportAuditDeletedSitesView(ReportAuditDeletedSites AuditDeletedSite)
        {
            try
            {
                // With a null row nothing is assigned, so the strings read null and occurred reads
                // DateTime.MinValue.
                if (AuditDeletedSite != null)
                {
                    web_URL = AuditDeletedSite.web_URL;
                    web_Title = AuditDeletedSite.web_Title;
                    deleted_Site = AuditDeletedSite.deleted_Site;
                    occurred = AuditDeletedSite.occurred;
                    performed_By = AuditDeletedSite.performed_By;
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
        [DisplayName("Deleted Site")]
        public string deleted_Site { get; set; }
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }

    }
}
