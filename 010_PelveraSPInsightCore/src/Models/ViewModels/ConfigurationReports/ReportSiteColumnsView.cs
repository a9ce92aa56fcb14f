/*
 * Turns one ReportSiteColumns record into a report row. The constructor copies fourteen fields one
 * to one. The DisplayName attributes give each property the label that a TypeDescriptor-based
 * consumer shows instead of the identifier, for example "Type Internal Name" for
 * Type_Internal_Name. Null input leaves every string null and Version at 0. An exception from any
 * getter is caught and ignored, so only the fields copied before it are set.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportSiteColumnsView
    {
        public ReportSiteColumnsView(ReportSiteColumns siteColumn)
        {
            try
            {
                if (siteColumn != null)
                {
                    this.Web_URL = siteColumn.Web_URL;
                    this.Web_Title = siteColumn.Web_Title;
                    this.Column_Name = siteColumn.Column_Name;
                    this.Type_Internal_Name = siteColumn.Type_Internal_Name;
                    this.Type_Display_Name = siteColumn.Type_Display_Name;
                    this.Group = siteColumn.Group;
                    this.Description = siteColumn.Description;
                    // Flags such as Required, Enforce_Unique_Values and ReadOnly_Field are copied
                    // as strings, so they show as whatever text the record holds.
                    this.Required = siteColumn.Required;
                    this.Default_Value = siteColumn.Default_Value;
                    this.Enforce_Unique_Values = siteColumn.Enforce_Unique_Values;
                    this.Push_Changes_To_Lists = siteColumn.Push_Changes_To_Lists;
                    this.ReadOnly_Field = siteColumn.ReadOnly_Field;
                    this.Used_In_Web_Content_Types = siteColumn.Used_In_Web_Content_Types;
                    this.Version = siteColumn.Version;
                }
            }
            catch (Exception ex) { }
        }

        [DisplayName("Web URL")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Column Name")]
        public string Column_Name { get; set; }

        [DisplayName("Type Internal Name")]
        public string Type_Internal_Name { get; set; }

        [DisplayName("Type Display Name")]
        public string Type_Display_Name { get; set; }

        [DisplayName("Group")]
        public string Group { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }

        [DisplayName("Required")]
        public string Required { get; set; }

        [DisplayName("Default Value")]
        public string Default_Value { get; set; }

        [DisplayName("Enforce Unique Values")]
        public string Enforce_Unique_Values { get; set; }

        [DisplayName("Push Changes To Lists")]
        public string Push_Changes_To_Lists { get; set; }

        [DisplayName("ReadOnly Field")]
        public string ReadOnly_Field { get; set; }

        [DisplayName("Used In Web Content Types")]
        public string Used_In_Web_Content_Types { get; set; }

        /// <summary>
        /// Version is the only non-string property and defaults to 0.
        /// </summary>
        [DisplayName("Version")]
        public int Version { get; set; }
    }
}
