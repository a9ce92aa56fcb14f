/*
 * Presents one custom audit event as a display row, copying the item's URL, type and name, the
 * event's name and data, the time, and the user name and identifier. A null record leaves the
 * strings null and occurred at DateTime.MinValue. An exception during the copy is swallowed
 * without logging, leaving only the values set before it.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditCustomEventsView
    {
        /// <summary>
        /// Constructor of the ReportAuditCustomEventsView object.
        /// </summary>
        /// <param name="auditCustom">ReportAuditCustomEvents DataModels.</param>
        public ReportAuditCustomEventsView(ReportAuditCustomEvents auditCustom)
        {
            try
            {
                if (auditCustom != null)
                {
                    item_URL = auditCustom.item_URL;
                    item_Type = auditCustom.item_Type;
                    item_Name = auditCustom.item_Name;
                    event_Name = auditCustom.event_Name;
                    event_Data = auditCustom.event_Data;
                    occurred = auditCustom.occurred;
                    performed_By = auditCustom.performed_By;
                    // The source member is spelled performed_By_Id and the view's property
                    // performed_By_ID, so renaming either one means updating this line.
                    performed_By_ID = auditCustom.performed_By_Id;
                }
            }
            catch (Exception ex)
            {
            }
        }

        #region Properties

        [DisplayName("Item URL")]
        public String item_URL { get; set; }

        [DisplayName("Item Type")]
        public String item_Type { get; set; }

        [DisplayName("Item Name")]
        public String item_Name { get; set; }

        [DisplayName("Event Name")]
        public String event_Name { get; set; }

        /// <summary>
        /// event_Data is kept as the string the record holds, with no parsing.
        /// </summary>
        [DisplayName("Event Data")]
        public String event_Data { get; set; }

        [DisplayName("Occured")]
        public DateTime occurred { get; set; }

        [DisplayName("Performed By")]
        public String performed_By { get; set; }

        [DisplayName("Performed By ID")]
        public String performed_By_ID { get; set; }

        #endregion
    }
}
