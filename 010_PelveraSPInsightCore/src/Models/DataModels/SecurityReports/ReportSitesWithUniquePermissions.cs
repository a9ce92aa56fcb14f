/*
 * Holds one row of a report that lists sites with unique permissions: the web, a group or user on
 * it, and the job the row belongs to.
 */
namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    #region Namespaces

    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;

    #endregion
    public class ReportSitesWithUniquePermissions
    {
        /// <summary>
        /// The int Id is the Key, so a row's identity is this number, not the web URL.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Key]
        public int Id { get; set; }
        public string Web_URL { get; set; }
        public string Web_Title { get; set; }
        public string Groups_Or_Users { get; set; }
        public string Display_Name { get; set; }
        public string Description { get; set; }
        public System.Int32 jobId { get; set; }
    }
}
