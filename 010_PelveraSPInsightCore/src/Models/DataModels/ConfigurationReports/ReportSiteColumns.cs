/*
 * Holds one site column row for a report: the web it belongs to, the column's name, internal and
 * display type names, group, description, several setting flags, default value, the content types
 * that use it and an int version, keyed by Id and grouped by jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportSiteColumns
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
        public string Column_Name
        {
            get;
            set;
        }
        public string Type_Internal_Name
        {
            get;
            set;
        }
        public string Type_Display_Name
        {
            get;
            set;
        }
        public string Group
        {
            get;
            set;
        }
        public string Description
        {
            get;
            set;
        }
        /// <summary>
        /// Required and the other yes/no settings are strings, so the type permits any text or
        /// null.
        /// </summary>
        public string Required
        {
            get;
            set;
        }
        public string Default_Value
        {
            get;
            set;
        }
        public string Enforce_Unique_Values
        {
            get;
            set;
        }
        public string Push_Changes_To_Lists
        {
            get;
            set;
        }
        public string ReadOnly_Field
        {
            get;
            set;
        }
        public string Used_In_Web_Content_Types
        {
            get;
            set;
        }
        /// <summary>
        /// The only typed number besides the keys; an unset version reads as 0.
        /// </summary>
        public int Version
        {
            get;
            set;
        }
    }
}
