/*
 * Builds a display model for one content database by copying eight fields from a ContentDatabase,
 * all held as strings. Unlike the report views, it has no null check. A null argument throws
 * inside the try, the error is written through ActiveErrorLogWriter, and every property stays
 * null. The labels set here are the same strings GetDifference reports when two instances differ.
 */
using System;
using Pelvera.SPInsight.Core.Models.DataModels;
using static Pelvera.Windows.Application.Logging.ErrorLog;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class ContentDBViewModel
    {
        public ContentDBViewModel(ContentDatabase contentdb)
        {
            try
            {
                Name = contentdb.Name;
                Id = contentdb.Id;
                DiskSizeRequiredForBackup = contentdb.DiskSizeRequiredForBackup;
                IsAttachedToFarm = contentdb.IsAttachedToFarm;
                IsExistsInFarm = contentdb.IsExistsInFarm;
                MaximumNumberofSites = contentdb.MaximumNumberofSites;
                Server = contentdb.Server;
                SiteCount = contentdb.SiteCount;
            }
            catch (Exception ex)
            {
                // Logging passes the class and constructor names plus the exception. The object is
                // still returned, with only the fields assigned before the failure filled.
                ActiveErrorLogWriter.WriteToLog("ContentDBViewModel", "ContentDBViewModel", ex);
            }
        }

        public string Name { get; set; }

        public string Id { get; set; }

        public string Server { get; set; }

        [System.ComponentModel.DisplayName("Exists in Farm")]
        public string IsExistsInFarm { get; set; }

        [System.ComponentModel.DisplayName("Attached to Farm")]
        public string IsAttachedToFarm { get; set; }

        [System.ComponentModel.DisplayName("Sites count")]
        public string SiteCount { get; set; }

        /// <summary>
        /// GetDifference emits this exact label text, so changing one without the other makes the
        /// two disagree.
        /// </summary>
        [System.ComponentModel.DisplayName("Maximum numberof Sites")]
        public string MaximumNumberofSites { get; set; }

        [System.ComponentModel.DisplayName("Disk size required for backup")]
        public string DiskSizeRequiredForBackup { get; set; }
    }
}
