/*
 * Report row for one content database of a web application, recording its server, status and farm
 * membership flags as text and its site counts and backup size as Int32 values.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportContentDatabases
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string Web_Application { get; set; }
        public string Database_Name { get; set; }
        public string Database_Status { get; set; }
        public string Database_Server { get; set; }
        public string Exists_In_Farm { get; set; }
        public string Attached_To_Farm { get; set; }
        /// <summary>
        /// These counts are Int32, so comparisons such as Current_Number_Of_Sites against
        /// Site_Level_Warning are numeric (1200 against 2000) rather than the text ordering used in
        /// the site model classes.
        /// </summary>
        public Int32 Current_Number_Of_Sites { get; set; }
        public Int32 Site_Level_Warning { get; set; }
        public Int32 Maximum_Number_Of_Sites { get; set; }
        public Int32 Disk_Size_Required_For_Backup { get; set; }
    }
}
