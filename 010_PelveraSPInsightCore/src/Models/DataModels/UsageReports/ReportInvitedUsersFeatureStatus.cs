/*
 * Report row pairing a web's enterprise feature status at the site collection and site levels with
 * one account, its type and its permission levels, all as text under a JobId.
 */
using System.ComponentModel.DataAnnotations;
using System;
namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportInvitedUsersFeatureStatus
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string Web_URL { get; set; }
        public string Web_Title { get; set; }
        public string Enterprise_Site_Collection_Features { get; set; }
        public string Enterprise_Site_Features { get; set; }
        public string Account_Display_Name { get; set; }
        public string Account_Name { get; set; }
        public string Account_Type { get; set; }
        public string Permission_Levels { get; set; }
    }
}
