/*
 * Two display forms of one site-collection summary record. ReportSiteCollectionSummaryView copies
 * nineteen values: the web application, the site URL, the creation date and three last-modified
 * dates, the name, display name and email of the primary and secondary owners, four counts, the
 * two audit-log trimming settings and the content database name.
 * ReportSiteCollectionSummaryView2007 takes the same record type and copies the same values except
 * the audit-log pair, seventeen in all. Each constructor copies values unchanged inside a try
 * block whose catch discards any exception.
 */
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    /// <summary>
    /// The full form, the only one of the two that exposes the audit-log trimming settings.
    /// </summary>
    public class ReportSiteCollectionSummaryView
    {
        public ReportSiteCollectionSummaryView(ReportSiteCollectionSummary siteCol)
        {
            try
            {
                // With a null record the view still builds: strings stay null, counts stay 0 and
                // all four dates stay DateTime.MinValue.
                if (siteCol != null)
                {
                    this.Web_Application = siteCol.Web_Application;
                    this.Site_URL = siteCol.Site_URL;
                    this.Created_Date = siteCol.Created_Date;
                    // The item, content and security modification times are kept as three separate
                    // values; they are not merged or compared here.
                    this.Last_Item_Modified_Date = siteCol.Last_Item_Modified_Date;
                    this.Last_Content_Modified_Date = siteCol.Last_Content_Modified_Date;
                    this.Last_Security_Modified_Date = siteCol.Last_Security_Modified_Date;
                    // Each owner contributes three strings copied as they are, so an unset
                    // secondary owner in the record stays unset here.
                    this.Primary_Owner_Name = siteCol.Primary_Owner_Name;
                    this.Primary_Owner_Display_Name = siteCol.Primary_Owner_Display_Name;
                    this.Primary_Owner_Email = siteCol.Primary_Owner_Email;
                    this.Secondary_Owner_Name = siteCol.Secondary_Owner_Name;
                    this.Secondary_Owner_Display_Name = siteCol.Secondary_Owner_Display_Name;
                    this.Secondary_Owner_Email = siteCol.Secondary_Owner_Email;
                    // The four counts are copied, not computed. A collection with no sub-webs
                    // therefore shows 0, the same value a null record would leave.
                    this.Number_Of_Sub_Webs = siteCol.Number_Of_Sub_Webs;
                    this.Number_Of_Users = siteCol.Number_Of_Users;
                    this.Number_Of_Groups = siteCol.Number_Of_Groups;
                    this.Number_Of_Alerts = siteCol.Number_Of_Alerts;
                    // The retention period is assigned before the trim flag but declared after it
                    // below. The assignment order has no effect on the properties themselves.
                    this.Audit_Log_Trimming_Retention_Period= siteCol.Audit_Log_Trimming_Retention_Period;
                    this.Automatically_Trim_The_Audit_Log = siteCol.Automatically_Trim_The_Audit_Log;
                    this.Content_Database_Name = siteCol.Content_Database_Name; 
                }
            }catch(Exception ex)
            {
            }
        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("Site Url")]
        public string Site_URL { get; set; }

        /// <summary>
        /// Non-nullable, so an absent creation date cannot be null and reads DateTime.MinValue.
        /// </summary>
        [DisplayName("Created Date")]
        public DateTime Created_Date { get; set; }

        [DisplayName("Last Item Modified Date")]
        public DateTime Last_Item_Modified_Date { get; set; }

        [DisplayName("Last Content Modified Date")]
        public DateTime Last_Content_Modified_Date { get; set; }

        [DisplayName("Last Security Modified Date")]
        public DateTime Last_Security_Modified_Date { get; set; }

        [DisplayName("Primary Owner Name")]
        public string Primary_Owner_Name { get; set; }

        [DisplayName("Primary Owner Display Name")]
        public string Primary_Owner_Display_Name { get; set; }

        [DisplayName("Primary Owner Email")]
        public string Primary_Owner_Email { get; set; }

        [DisplayName("Secondary Owner Name")]
        public string Secondary_Owner_Name { get; set; }

        [DisplayName("Secondary Owner Display Name")]
        public string Secondary_Owner_Display_Name { get; set; }

        [DisplayName("Secondary Owner Email")]
        public string Secondary_Owner_Email { get; set; }

        /// <summary>
        /// The label uses "Sub-webs" with a hyphen, while the property name uses underscores; only
        /// the attribute text is the label.
        /// </summary>
        [DisplayName("Number of Sub-webs")]
        public int Number_Of_Sub_Webs { get; set; }

        [DisplayName("Number of Users")]
        public int Number_Of_Users { get; set; }

        [DisplayName("Number of Groups")]
        public int Number_Of_Groups { get; set; }

        [DisplayName("Number of Alerts")]
        public int Number_Of_Alerts { get; set; }

        /// <summary>
        /// Held as a string, so the record's own text for the trim setting is shown unchanged, with
        /// no boolean parsing.
        /// </summary>
        [DisplayName("Automatically Trim The Audit Log")]
        public string Automatically_Trim_The_Audit_Log { get; set; }

        /// <summary>
        /// Also a string: no unit is added and no numeric check is made. For example, a record
        /// value of "30" appears as "30".
        /// </summary>
        [DisplayName("Audit Log Trimming Retention Period")]
        public string Audit_Log_Trimming_Retention_Period { get; set; }
        
        [DisplayName("Content Database Name")]
        public string Content_Database_Name { get; set; }
    }

    /// <summary>
    /// Uses the same property names and DisplayName labels as the full view minus the two audit-log
    /// properties. Code that reads properties by name finds the same columns without those two.
    /// </summary>
    public class ReportSiteCollectionSummaryView2007
    {
        public ReportSiteCollectionSummaryView2007(ReportSiteCollectionSummary siteCol)
        {
            try
            {
                // Same null guard and discarded exceptions as the full view, so a null record
                // again gives null strings, zero counts and DateTime.MinValue dates.
                if (siteCol != null)
                {
                    this.Web_Application = siteCol.Web_Application;
                    this.Site_URL = siteCol.Site_URL;
                    this.Created_Date = siteCol.Created_Date;
                    this.Last_Item_Modified_Date = siteCol.Last_Item_Modified_Date;
                    this.Last_Content_Modified_Date = siteCol.Last_Content_Modified_Date;
                    this.Last_Security_Modified_Date = siteCol.Last_Security_Modified_Date;
                    this.Primary_Owner_Name = siteCol.Primary_Owner_Name;
                    this.Primary_Owner_Display_Name = siteCol.Primary_Owner_Display_Name;
                    this.Primary_Owner_Email = siteCol.Primary_Owner_Email;
                    this.Secondary_Owner_Name = siteCol.Secondary_Owner_Name;
                    this.Secondary_Owner_Display_Name = siteCol.Secondary_Owner_Display_Name;
                    this.Secondary_Owner_Email = siteCol.Secondary_Owner_Email;
                    this.Number_Of_Sub_Webs = siteCol.Number_Of_Sub_Webs;
                    this.Number_Of_Users = siteCol.Number_Of_Users;
                    this.Number_Of_Groups = siteCol.Number_Of_Groups;
                    // The audit-log assignments of the full constructor are absent here. The
                    // content database name follows the alert count directly.
                    this.Number_Of_Alerts = siteCol.Number_Of_Alerts;                    
                    this.Content_Database_Name = siteCol.Content_Database_Name;
                }
            }catch(Exception ex) { }
        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("Site Url")]
        public string Site_URL { get; set; }

        /// <summary>
        /// Dates here are non-nullable, as in the full view.
        /// </summary>
        [DisplayName("Created Date")]
        public DateTime Created_Date { get; set; }

        [DisplayName("Last Item Modified Date")]
        public DateTime Last_Item_Modified_Date { get; set; }

        [DisplayName("Last Content Modified Date")]
        public DateTime Last_Content_Modified_Date { get; set; }

        [DisplayName("Last Security Modified Date")]
        public DateTime Last_Security_Modified_Date { get; set; }

        [DisplayName("Primary Owner Name")]
        public string Primary_Owner_Name { get; set; }

        [DisplayName("Primary Owner Display Name")]
        public string Primary_Owner_Display_Name { get; set; }

        [DisplayName("Primary Owner Email")]
        public string Primary_Owner_Email { get; set; }

        [DisplayName("Secondary Owner Name")]
        public string Secondary_Owner_Name { get; set; }
                
        [DisplayName("Secondary Owner Display Name")]
        public string Secondary_Owner_Display_Name { get; set; }
        
        [DisplayName("Secondary Owner Email")]
        public string Secondary_Owner_Email { get; set; }
        
        [DisplayName("Number of Sub-webs")]
        public int Number_Of_Sub_Webs { get; set; }
        
        [DisplayName("Number of Users")]
        public int Number_Of_Users { get; set; }
        
        [DisplayName("Number of Groups")]
        public int Number_Of_Groups { get; set; }
        
        [DisplayName("Number of Alerts")]
        public int Number_Of_Alerts { get; set; }
        
        /// <summary>
        /// The content database name is copied as the record's own text.
        /// </summary>
        [DisplayName("Content Database Name")]
        public string Content_Database_Name { get; set; }
    }
}
