/*
 * Presents one content alert record as sixteen labelled string properties copied from
 * ReportContentAlerts. It carries the same fields as ContentAlertsView2007 plus Delivery_Methods.
 * The constructor skips copying for a null input and swallows any exception without logging. A
 * caller gets a full copy, a partial copy up to a failing getter, or an object of nulls.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    public class ReportContentAlertsView
    {
        #region constructor
        /// <summary>
        /// No error reaches the caller or the log, so a caller that needs to detect a failure has
        /// to check for null properties itself.
        /// </summary>
        public ReportContentAlertsView(ReportContentAlerts contentAlert)
        {
            try
            {
                if (contentAlert != null)
                {
                    this.Web_Url = contentAlert.Web_Url;
                    this.Web_Title = contentAlert.Web_Title;
                    this.List_Url = contentAlert.List_Url;
                    this.List_Name = contentAlert.List_Name;
                    this.Item_Name = contentAlert.Item_Name;
                    this.Alert_Title = contentAlert.Alert_Title;
                    this.Owner = contentAlert.Owner;
                    this.Set_For = contentAlert.Set_For;
                    this.Alert_Type = contentAlert.Alert_Type;
                    this.Alert_Filter = contentAlert.Alert_Filter;
                    this.Alert_Frequency = contentAlert.Alert_Frequency;
                    // Delivery_Methods is the only field this type reads that
                    // ContentAlertsView2007 does not.
                    this.Delivery_Methods = contentAlert.Delivery_Methods;
                    this.Alert_Status = contentAlert.Alert_Status;
                    this.Email_Recipient = contentAlert.Email_Recipient;
                    this.Alert_Day = contentAlert.Alert_Day;
                    this.Alert_Time = contentAlert.Alert_Time;
                }
            }
            catch (Exception) { }
        }
        #endregion
        #region Properties

        [DisplayName("Web Url")]
        public string Web_Url { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("List Url")]
        public string List_Url { get; set; }

        [DisplayName("List Name")]
        public string List_Name { get; set; }

        [DisplayName("Item Name")]
        public string Item_Name { get; set; }

        [DisplayName("Alert Title")]
        public string Alert_Title { get; set; }

        [DisplayName("Owner")]
        public string Owner { get; set; }

        [DisplayName("Set For")]
        public string Set_For { get; set; }

        [DisplayName("Alert Type")]
        public string Alert_Type { get; set; }

        [DisplayName("Alert Filter")]
        public string Alert_Filter { get; set; }

        [DisplayName("Alert Frequency")]
        public string Alert_Frequency { get; set; }

        /// <summary>
        /// "Delivery Methods" is the one header this type shows that ContentAlertsView2007 lacks.
        /// </summary>
        [DisplayName("Delivery Methods")]
        public string Delivery_Methods { get; set; }

        [DisplayName("Alert Status")]
        public string Alert_Status { get; set; }

        [DisplayName("Email Recipient")]
        public string Email_Recipient { get; set; }

        [DisplayName("Alert Day")]
        public string Alert_Day { get; set; }

        [DisplayName("Alert Time")]
        public string Alert_Time { get; set; }

        #endregion
    }
}
