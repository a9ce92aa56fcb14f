/*
 * Copies one ReportWebApplicationSummary row into fifteen labelled properties covering a web
 * application's host and port, zone, authentication settings, application pool, identity and
 * content databases. Apart from Port_Number, every property is a string, so flags and counts
 * arrive already formatted and are shown as they are. A null row leaves all properties at their
 * defaults.
 */
using System;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class ReportWebApplicationSummaryView
    {
        public ReportWebApplicationSummaryView(ReportWebApplicationSummary webAppSum)
        {
           try
           {
               // Without a row, Port_Number is 0 and every other property is null.
               if (webAppSum != null)
               {
                   this.Web_Application = webAppSum.Web_Application;

                   this.Version = webAppSum.Version;

                   this.Host_Name = webAppSum.Host_Name;
                   // Port_Number is the only numeric property in this view.
                   this.Port_Number = webAppSum.Port_Number;
                   this.Zone = webAppSum.Zone;
                   // Allow_Anonymous and Use_Secure_Sockets_Layer are strings, not booleans, so
                   // their text comes from the data model.
                   this.Allow_Anonymous = webAppSum.Allow_Anonymous;
                   this.Authentication_Mode = webAppSum.Authentication_Mode;
                   this.Authentication_Provider = webAppSum.Authentication_Provider;
                   this.Use_Secure_Sockets_Layer = webAppSum.Use_Secure_Sockets_Layer;
                   this.Application_Pool_Name = webAppSum.Application_Pool_Name;
                   this.Application_Pool_Status = webAppSum.Application_Pool_Status;
                   this.Identity_Type = webAppSum.Identity_Type;
                   this.UserName = webAppSum.UserName;
                   // Number_Of_Content_Databases is a string despite holding a count, so it sorts
                   // and compares as text. For example, "10" sorts before "9".
                   this.Number_Of_Content_Databases = webAppSum.Number_Of_Content_Databases;
                    // Content_Databases is a single string, so any list of database names must
                    // already be joined in the data model.
                    this.Content_Databases = webAppSum.Content_Databases;
               }
           }
           catch (Exception ex)
           {
           }

        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("Version")]
        public string Version { get; set; }

        [DisplayName("Host Name")]
        public string Host_Name { get; set; }

        [DisplayName("Port Number")]
        public int Port_Number { get; set; }

        [DisplayName("Zone")]
        public string Zone { get; set; }

        [DisplayName("Allow Anonymous")]
        public string Allow_Anonymous { get; set; }

        [DisplayName("Authentication Mode")]
        public string Authentication_Mode { get; set; }

        [DisplayName("Authentication Provider")]
        public string Authentication_Provider { get; set; }

        [DisplayName("Use Secure Socket Layer")]
        public string Use_Secure_Sockets_Layer { get; set; }

        [DisplayName("Application Pool Name")]
        public string Application_Pool_Name { get; set; }

        [DisplayName("Application Pool Status")]
        public string Application_Pool_Status { get; set; }

        [DisplayName("Identity Type")]
        public string Identity_Type { get; set; }

        [DisplayName("User Name")]
        public string UserName { get; set; }

        [DisplayName("Number of Content Database")]
        public string Number_Of_Content_Databases { get; set; }

        [DisplayName("Content Database")]
        public string Content_Databases { get; set; }

    }
}
