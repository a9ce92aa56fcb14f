/*
 * A ClientMessage of type Heartbeat whose job element is named Initiate-HeartbeatService and has a
 * new GUID Id, with Scope, User, Settings and JobId set to the text NA.
 */
using System;
using System.Xml.Linq;

namespace Pelvera.SPInsight.Core.Communication
{
    public sealed class HeartbeatJobMessage : ClientMessage
    {
        public HeartbeatJobMessage() : base(ClientMessageType.Heartbeat)
        {}

        protected override XElement GetJobElement()
        {
            // The Id attribute is a new GUID on each call, separate from the header's MessageId.
            var job = new XElement
                (
                    "Job",
                        new XAttribute("Name", "Initiate-HeartbeatService"),
                        new XAttribute("Id", Guid.NewGuid()),
                        new XElement("Scope", "NA"),
                        new XElement("User", "NA"),
                        new XElement("Settings", "NA"),
                        new XElement("JobId", "NA")
                );
            
            return job;
        }
    }
}
