/*
 * Wraps an event receiver data model as string properties for display, copying its fields in the
 * constructor. A null source leaves every property null, and a failure during copying is logged
 * and swallowed, which can leave the instance partly filled.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
   public class EventReceiverViewModel
    {
        /// <summary>
        /// Being static, a single list is shared by all code in the process, and it is null until
        /// assigned.
        /// </summary>
        public static List<string> eventRecieverCollection;

        public EventReceiverViewModel(Models.DataModels.EventReceiver eventReceiver)
        {
            try
            {
                if (eventReceiver != null)
                {
                    this.Name = eventReceiver.Name;
                    this.ContextItemUrl = eventReceiver.ContextItemUrl;
                    this.Credential = eventReceiver.Credential;
                    this.Data = eventReceiver.Data;
                    this.Filter = eventReceiver.Filter;
                    this.HostType = eventReceiver.HostType;
                    this.Type = eventReceiver.Type;
                    this.Url = eventReceiver.Url;
                }
            }
            catch (Exception exp)
            {
                Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("EventReceiverViewModel", "EventReceiverViewModel", exp);
            }
        }
        public string Name { get; set; }
        [DisplayName("Context Item URL")]
        public string ContextItemUrl { get; set; }
        public string Credential { get; set; }
        public string Data { get; set; }
        public string Filter { get; set; }
        [DisplayName("Host Type")]
        public string HostType { get; set; }
        /// <summary>
        /// The constructor never assigns Synchronization, so it stays null unless set afterwards.
        /// </summary>
        public string Synchronization { get; set; }
        public string Type { get; set; }
        [DisplayName("URL")]
        public string Url { get; set; }
    }
}
