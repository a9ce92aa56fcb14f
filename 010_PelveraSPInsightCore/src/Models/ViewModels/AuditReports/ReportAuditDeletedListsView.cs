/*
 * Turns one deleted-list audit row from the data model into a display object whose labels come
 * from the DisplayName attributes. The constructor assigns the web URL, web title, deleted list
 * name, occurrence time and actor one to one. Nothing is reformatted, filtered or validated, so
 * the view shows exactly what the data row holds.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditDeletedListsView
    {
        public ReportAuditDeletedListsView(ReportAuditDeletedLists AuditDeletedList)
        {
            try
            {
                // A null row is accepted. The strings stay null and occurred stays at
                // DateTime.MinValue, because DateTime cannot be null.
                if (AuditDeletedList != null)
                {
                    web_URL = AuditDeletedList.web_URL;
                    web_Title = AuditDeletedList.web_Title;
                    deleted_List = AuditDeletedList.deleted_List;
                    occurred = AuditDeletedList.occurred;
                    performed_By = AuditDeletedList.performed_By;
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
        [DisplayName("Deleted List")]
        public string deleted_List { get; set; }
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }
    }
}
