/*
 * Turns one managed-path record into a four-column report row. The path count is an int, and the
 * other three columns are strings. A null record leaves the strings null and the count at 0.
 * Copying exceptions are swallowed.
 */
using System;
using System.ComponentModel;
using System.IO;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportManagedPathsView
    {
        public ReportManagedPathsView(DataModels.ConfigurationReports.ReportManagedPaths managePath)
        {
            try
            {
                if (managePath != null)
                {
                    this.Web_Application = managePath.Web_Application;
                    // Copied unchanged from the source record. This class does not count anything
                    // itself.
                    this.Number_of_Managed_Paths = managePath.Number_of_Managed_Paths;
                    this.Managed_Path_Name = managePath.Managed_Path_Name;
                    this.Managed_Path_Type = managePath.Managed_Path_Type;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("Number of Managed Paths")]
        public int Number_of_Managed_Paths { get; set; }

        [DisplayName("Managed Path Name")]
        public string Managed_Path_Name { get; set; }

        [DisplayName("Managed Path Type")]
        public string Managed_Path_Type { get; set; }
    }
}
