using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Xml.Linq;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Communication;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Common
{
    public partial class CommonFunctions
    {
        /// <summary>
        /// Asks the agent of the site collection for its audit settings (job "AuditSettings");
        /// the answer comes back as ConfigAuditSettingsSuccess through the broadcast callback.
        /// </summary>
        public void SendMessage(string auditUrl, string userId)
        {
            XElement content = new XElement("AgentMessage",
                new XElement("Job", new XAttribute("Name", "AuditSettings")),
                new XElement("JobId", 0),
                new XElement("Url", auditUrl),
                new XElement("AuditUrl", auditUrl),
                new XElement("User", userId));
            SendAuditMessage(content, auditUrl);
        }

        /// <summary>
        /// Sends the audit settings chosen on the audit settings page to the agent (job "Audit"),
        /// which applies them to every site collection in the comma separated URL list; the
        /// outcome comes back as AuditSettingsSuccess or AuditSettingsFailed.
        /// </summary>
        public void SendMessage(string auditUrls, bool manageAudit, bool checkView, bool checkEdit, bool checkCheckInOut,
            bool checkCopy, bool checkDelete, bool checkEditContent, bool checkSearch, bool checkPermissions,
            bool auditLogTrim, int retentionPeriod, string auditLogLocation, string userId)
        {
            XElement content = new XElement("AgentMessage",
                new XElement("Job", new XAttribute("Name", "Audit")),
                new XElement("JobId", 0),
                new XElement("Url", auditUrls.Split(',')[0]),
                new XElement("AuditUrl", auditUrls),
                new XElement("User", userId),
                new XElement("DoNotOverWrite", !manageAudit),
                new XElement("CheckView", checkView),
                new XElement("CheckEdit", checkEdit),
                new XElement("CheckCheckIn", checkCheckInOut),
                new XElement("CheckCopy", checkCopy),
                new XElement("CheckDelete", checkDelete),
                new XElement("CheckEditContent", checkEditContent),
                new XElement("CheckSearch", checkSearch),
                new XElement("CheckEditUser", checkPermissions),
                new XElement("AuditLogTrim", auditLogTrim),
                new XElement("RetentionPeriod", retentionPeriod),
                new XElement("AuditLogLocation", auditLogLocation));
            SendAuditMessage(content, auditUrls.Split(',')[0]);
        }

        /// <summary>
        /// Sends the message to the first agent of the farm whose site collection matches the
        /// URL, as TaskRunnerCore does for reports; nothing is sent when no site collection matches.
        /// </summary>
        private static void SendAuditMessage(XElement content, string url)
        {
            string siteUrl = HttpUtility.UrlDecode(url ?? string.Empty).ToUpper();
            ProvisionAgent agent = null;
            using (SharePointContext context = new SharePointContext(new DBConnectionString().GetConnectionString()))
            {
                List<ProvisionSiteCollection> siteCollections = context.ProvisionSiteCollections
                    .Where(m => m.Url.ToUpper() == siteUrl || siteUrl.StartsWith(m.Url.ToUpper())).ToList();
                ProvisionSiteCollection siteCollection = siteCollections.FirstOrDefault();
                if (siteCollection != null)
                {
                    agent = siteCollection.WebApplication.Farm.ProvisionAgents.FirstOrDefault();
                }
            }
            if (agent == null)
            {
                return;
            }
            MemoryStream messageBody = new MemoryStream();
            new XDocument(content).Save(messageBody);
            messageBody.Position = 0L;
            new Binding().CreateProxy(agent.ServerName, agent.Port).ProcessMessage(messageBody);
        }
    }
}
