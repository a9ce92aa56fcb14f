/*
 * Presents one audited search: the site, the query text, the search scope, when it ran and who ran
 * it. The constructor assigns all six values from the data row as given, so the query appears
 * exactly as recorded.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditSearchView
    {
        public ReportAuditSearchView(ReportAuditSearch AuditSearch)
        {
            try
            {
                // For a null row nothing is assigned, so the strings stay null and occurred stays
                // DateTime.MinValue.
                if (AuditSearch != null)
                {
                    web_URL = AuditSearch.web_URL;
                    web_Title = AuditSearch.web_Title;
                    query = AuditSearch.query;
                    search_Scope = AuditSearch.search_Scope;
                    occurred = AuditSearch.occurred;
                    performed_By = AuditSearch.performed_By;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("Web URL")]
        public string web_URL { get; set; }
        [DisplayName("Web Title")]
        public string web_Title { get; set; }
        [DisplayName("Query")]
        public string query { get; set; }
        [DisplayName("Search Scope")]
        public string search_Scope { get; set; }
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }

    }
}
