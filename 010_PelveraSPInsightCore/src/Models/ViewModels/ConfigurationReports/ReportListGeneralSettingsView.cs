/*
 * Turns one list's general settings record into a twenty-two-column report row. Twenty columns are
 * strings and two are version limits held as ints. The constructor copies every field in
 * declaration order. If the record is null, nothing is copied, so strings stay null and the limits
 * stay 0. An exception while reading the source stops the copy at that field without surfacing,
 * leaving that column and every later one at its default. Captions for each column come from the
 * DisplayName attributes, so renaming a property changes no caption.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportListGeneralSettingsView
    {
        public ReportListGeneralSettingsView(DataModels.ConfigurationReports.ReportListGeneralSettings listGeneral)
        {
            try
            {
                if (listGeneral != null)
                {
                    // Assignments follow the property declaration order. A failure part-way
                    // through leaves a contiguous tail of columns at their defaults, which helps
                    // locate the failing field.
                    this.List_URL = listGeneral.List_URL;
                    this.Base_Template = listGeneral.Base_Template;
                    this.List_Name = listGeneral.List_Name;
                    this.Description = listGeneral.Description;
                    this.Attachments_Enabled = listGeneral.Attachments_Enabled;
                    this.On_Quick_Launch_Bar = listGeneral.On_Quick_Launch_Bar;
                    this.Permission_Inheritance = listGeneral.Permission_Inheritance;
                    this.Versioning_Enabled = listGeneral.Versioning_Enabled;
                    this.Minor_Versions_Enabled = listGeneral.Minor_Versions_Enabled;
                    this.Folder_Creation_Enabled = listGeneral.Folder_Creation_Enabled;
                    this.RSS_Enabled = listGeneral.RSS_Enabled;
                    this.EMail_Enabled = listGeneral.EMail_Enabled;
                    // Major_Version_Limit and Major_With_Minor_Version_Limit are the only numeric
                    // columns. Each is copied as an int, so a null record shows 0 rather than an
                    // empty cell.
                    this.Major_Version_Limit = listGeneral.Major_Version_Limit;
                    this.Major_With_Minor_Version_Limit = listGeneral.Major_With_Minor_Version_Limit;
                    // Unique_Role_Assignments is copied separately from Permission_Inheritance.
                    // Both are plain strings taken as given, and this class does not derive one
                    // from the other.
                    this.Unique_Role_Assignments = listGeneral.Unique_Role_Assignments;
                    this.Force_Check_Out = listGeneral.Force_Check_Out;
                    this.Allow_Content_Types = listGeneral.Allow_Content_Types;
                    this.Allow_Everyone_To_View_Items = listGeneral.Allow_Everyone_To_View_Items;
                    this.Is_Site_Assets_Library = listGeneral.Is_Site_Assets_Library;
                    this.Throttling_Enabled = listGeneral.Throttling_Enabled;
                    this.Enforce_Data_Validation = listGeneral.Enforce_Data_Validation;
                    // Last field copied. It stays null if any earlier source read throws.
                    this.Allow_In_Search_Results = listGeneral.Allow_In_Search_Results;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("List URL")]
        public string List_URL { get; set; }

        [DisplayName("Base Template")]
        public string Base_Template { get; set; }

        [DisplayName("List Name")]
        public string List_Name { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }

        [DisplayName("Attachments Enabled")]
        public string Attachments_Enabled { get; set; }

        [DisplayName("On Quick Launch Bar")]
        public string On_Quick_Launch_Bar { get; set; }

        [DisplayName("Permission Inheritance")]
        public string Permission_Inheritance { get; set; }

        [DisplayName("Versioning Enabled")]
        public string Versioning_Enabled { get; set; }

        [DisplayName("Minor Versions Enabled")]
        public string Minor_Versions_Enabled { get; set; }

        [DisplayName("Folder Creation Enabled")]
        public string Folder_Creation_Enabled { get; set; }

        [DisplayName("RSS Enabled")]
        public string RSS_Enabled { get; set; }

        [DisplayName("EMail Enabled")]
        public string EMail_Enabled { get; set; }

        [DisplayName("Major Version Limit")]
        public int Major_Version_Limit { get; set; }

        [DisplayName("Major With Minor Version Limit")]
        public int Major_With_Minor_Version_Limit { get; set; }

        [DisplayName("Unique Role Assignments")]
        public string Unique_Role_Assignments { get; set; }

        [DisplayName("Force Check Out")]
        public string Force_Check_Out { get; set; }

        [DisplayName("Allow Content Types")]
        public string Allow_Content_Types { get; set; }

        [DisplayName("Allow Everyone To View Items")]
        public string Allow_Everyone_To_View_Items { get; set; }

        [DisplayName("Is Site Assets Library")]
        public string Is_Site_Assets_Library { get; set; }

        [DisplayName("Throttling Enabled")]
        public string Throttling_Enabled { get; set; }

        [DisplayName("Enforce Data Validation")]
        public string Enforce_Data_Validation { get; set; }

        [DisplayName("Allow In Search Results")]
        public string Allow_In_Search_Results { get; set; }
    }
}
