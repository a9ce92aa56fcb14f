/*
 * Holds one managed path row: the web application, the path's name and type, and a count, with an
 * Id key and jobId grouping.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportManagedPaths
    {
        [Key]
        public int Id
        {
            get;
            set;
        }
        public int jobId
        {
            get;
            set;
        }
        public string Web_Application
        {
            get;
            set;
        }
        /// <summary>
        /// An int stored on each row; nothing in the class ties it to how many rows exist.
        /// </summary>
        public int Number_of_Managed_Paths
        {
            get;
            set;
        }
        public string Managed_Path_Name
        {
            get;
            set;
        }
        public string Managed_Path_Type
        {
            get;
            set;
        }
    }
}
