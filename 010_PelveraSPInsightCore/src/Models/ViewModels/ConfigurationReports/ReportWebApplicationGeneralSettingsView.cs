/*
 * Flattens one ReportWebApplicationGeneralSettings record into twenty-two labelled properties that
 * describe a web application's general settings, one report row per instance. Several DisplayName
 * labels carry the unit of a numeric value, such as MB, minutes, days or percentage. The
 * properties themselves hold bare numbers, so the unit lives only in the label. Null input leaves
 * strings null and numbers at 0. An exception while copying is discarded, so only properties
 * assigned before it are set.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportWebApplicationGeneralSettingsView
    {
        public ReportWebApplicationGeneralSettingsView(ReportWebApplicationGeneralSettings webAppGeneralSet)
        {
            try
            {
                if (webAppGeneralSet != null)
                {
                    this.Web_Application = webAppGeneralSet.Web_Application;
                    this.Default_Time_Zone = webAppGeneralSet.Default_Time_Zone;
                    this.Default_Quota_Template = webAppGeneralSet.Default_Quota_Template;
                    this.Presence_Enabled = webAppGeneralSet.Presence_Enabled;
                    // The view stores a float, so a fractional upload size is kept.
                    this.Max_Upload_Size = webAppGeneralSet.Max_Upload_Size;
                    this.Alerts_Enabled = webAppGeneralSet.Alerts_Enabled;
                    // Max_Alerts is copied whatever Alerts_Limited says; the two are not
                    // cross-checked here.
                    this.Alerts_Limited = webAppGeneralSet.Alerts_Limited;
                    this.Max_Alerts = webAppGeneralSet.Max_Alerts;
                    this.RSS_Feeds_Enabled = webAppGeneralSet.RSS_Feeds_Enabled;
                    this.Blog_API_Enabled = webAppGeneralSet.Blog_API_Enabled;
                    this.Blog_API_Auth_Enabled = webAppGeneralSet.Blog_API_Auth_Enabled;
                    // Sec_Valid_Enabled is the abbreviated identifier shown as "Security
                    // Validation Enabled". The expiry flag and timeout that follow are also copied
                    // without reference to it.
                    this.Sec_Valid_Enabled = webAppGeneralSet.Sec_Valid_Enabled;
                    this.Security_Validation_Expires = webAppGeneralSet.Security_Validation_Expires;
                    this.Security_Validation_Timeout = webAppGeneralSet.Security_Validation_Timeout;
                    this.Send_Login_Credentials = webAppGeneralSet.Send_Login_Credentials;
                    this.Event_Handlers_Enabled = webAppGeneralSet.Event_Handlers_Enabled;
                    // Delete_Log_Entries and Log_Retention_Period are likewise copied
                    // independently of each other.
                    this.Delete_Log_Entries = webAppGeneralSet.Delete_Log_Entries;
                    this.Log_Retention_Period = webAppGeneralSet.Log_Retention_Period;
                    this.Recycle_Bin_Enabled = webAppGeneralSet.Recycle_Bin_Enabled;
                    // The three recycle bin values after Recycle_Bin_Enabled are copied even when
                    // that flag's text indicates the bin is off.
                    this.Recycle_Bin_Cleanup_Enabled = webAppGeneralSet.Recycle_Bin_Cleanup_Enabled;
                    this.Recycle_Bin_Retention_Period = webAppGeneralSet.Recycle_Bin_Retention_Period;
                    this.Second_Stage_Recycle_Bin_Quota = webAppGeneralSet.Second_Stage_Recycle_Bin_Quota;
                }
            }
            catch (Exception ex) { }
        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("Default Time Zone")]
        public string Default_Time_Zone { get; set; }

        [DisplayName("Default Quota Template")]
        public string Default_Quota_Template { get; set; }

        [DisplayName("Presence Enabled")]
        public string Presence_Enabled { get; set; }

        /// <summary>
        /// The property holds only the number, and the unit appears only in this label. A stored
        /// 250 therefore shows as 250 under the header "Maximum Upload Size (in MB)".
        /// </summary>
        [DisplayName("Maximum Upload Size (in MB)")]
        public float Max_Upload_Size { get; set; }

        [DisplayName("Alerts Enabled")]
        public string Alerts_Enabled { get; set; }

        [DisplayName("Alerts Limited")]
        public string Alerts_Limited { get; set; }

        /// <summary>
        /// Whole-number count; 0 when the record was null.
        /// </summary>
        [DisplayName("Maximum Alerts")]
        public int Max_Alerts { get; set; }

        [DisplayName("RSS Feeds Enabled")]
        public string RSS_Feeds_Enabled { get; set; }

        [DisplayName("Blog API Enabled")]
        public string Blog_API_Enabled { get; set; }

        [DisplayName("Blog API Authentication Enabled")]
        public string Blog_API_Auth_Enabled { get; set; }

        [DisplayName("Security Validation Enabled")]
        public string Sec_Valid_Enabled { get; set; }

        [DisplayName("Security Validation Expires")]
        public string Security_Validation_Expires { get; set; }

        /// <summary>
        /// Minutes, per the label. As an int it is 0 when the record was null, which a grid shows
        /// as a zero-minute timeout.
        /// </summary>
        [DisplayName("Security Validation Timeout (in mins)")]
        public int Security_Validation_Timeout { get; set; }

        [DisplayName("Send Login Credentials By E-Mail")]
        public string Send_Login_Credentials { get; set; }

        [DisplayName("Event Handlers Enabled")]
        public string Event_Handlers_Enabled { get; set; }

        [DisplayName("Delete Log Entries")]
        public string Delete_Log_Entries { get; set; }

        /// <summary>
        /// Whole days as an int. A null record shows as 0 days.
        /// </summary>
        [DisplayName("Log Retention Period (in days)")]
        public int Log_Retention_Period { get; set; }

        [DisplayName("Recycle Bin Enabled")]
        public string Recycle_Bin_Enabled { get; set; }

        [DisplayName("Recycle Bin Cleanup Enabled")]
        public string Recycle_Bin_Cleanup_Enabled { get; set; }

        /// <summary>
        /// Same unit and default as Log_Retention_Period: whole days, 0 when nothing was copied.
        /// </summary>
        [DisplayName("Recycle Bin Retention Period (in days)")]
        public int Recycle_Bin_Retention_Period { get; set; }

        /// <summary>
        /// A percentage stored as a whole number, so 50 means 50 percent, not 0.5.
        /// </summary>
        [DisplayName("Second Stage Recycle Bin Quota (in percentage)")]
        public int Second_Stage_Recycle_Bin_Quota { get; set; }
    }
}
