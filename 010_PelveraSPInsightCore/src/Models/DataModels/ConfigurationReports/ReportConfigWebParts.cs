/*
 * Holds one web part report row: the web URL and title, the web part's title, name and parent
 * folder, who created and last changed it and when, and its size, with an Id key and jobId
 * grouping.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportConfigWebParts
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
        public string Web_URL
        {
            get;
            set;
        }
        public string Web_Title
        {
            get;
            set;
        }
        public string Web_Part_Title
        {
            get;
            set;
        }
        public string Web_Part_Name
        {
            get;
            set;
        }
        public string Parent_Folder
        {
            get;
            set;
        }
        public string Author
        {
            get;
            set;
        }
        /// <summary>
        /// Created_Date and Last_Modified_Date are non-nullable DateTime values, so a missing date
        /// has to be given some value before the row is built.
        /// </summary>
        public DateTime Created_Date
        {
            get;
            set;
        }
        public string Last_Modified_By
        {
            get;
            set;
        }
        public DateTime Last_Modified_Date
        {
            get;
            set;
        }
        /// <summary>
        /// A float, unlike the string SizeInKB on BuiltInWebPart; the class does not state the
        /// unit.
        /// </summary>
        public float Size
        {
            get;
            set;
        }
    }
}
