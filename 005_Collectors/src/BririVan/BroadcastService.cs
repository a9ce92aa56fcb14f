namespace BririVan
{
    using System;
    using System.IO;
    using System.ServiceModel;
    using Microsoft.SharePoint.Administration;
    using System.Collections.Generic;
    using AgentCore;
    using DataCollection;
    using Models;
    using Pelvera.SPInsight.Core.Communication;

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerSession, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class BroadcastService : IBroadcastService
    {
        public IBroadcastServiceCallback _proxy
        {
            get
            {
                return OperationContext.Current.GetCallbackChannel<IBroadcastServiceCallback>();
            }
        }

        public void Dispose()
        {
        }

        public static bool Copy(Stream source, Stream destination)
        {
            int num;
            byte[] buffer = new byte[0x1000];
            try
            {
                while ((num = source.Read(buffer, 0, buffer.Length)) > 0)
                {
                    destination.Write(buffer, 0, num);
                }
                return true;
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("BroadcastService", "Copy", new string[] { exception.Message });
            }
            return false;
        }
        
        public void ProcessMessage(Stream data)
        {
            MemoryStream destination = new MemoryStream();
            if (Copy(data, destination))
            {
                destination.Position = 0L;
                Action<CallbackRequest<MemoryStream, IBroadcastServiceCallback>> processTask = X509 =>
                {
                    ReportRequestManager handler = new ReportRequestManager(X509.RequestStream, X509.Proxy);
                    handler.ProcessRequest();
                };
              ThreadPoolHelper.QueueOnThreadPool(new CallbackRequest<MemoryStream, IBroadcastServiceCallback>(destination, _proxy), processTask);
            }
        }

        public string GetCentralAdminURL()
        {
            return SPAdministrationWebApplication.Local.Sites[0].Url;
        }

        public string GetFarmID()
        {
            return SPFarm.Local.Id.ToString();
        }

        public string GetSharePointVersion()
        {
            return SPFarm.Local.BuildVersion.ToString();
        }

        public Dictionary<string, string> GetAgentDetails()
        {
            Dictionary<string, string> agentDetailsList = new Dictionary<string, string>();
            try
            {
                SPAdministrationWebApplication localSite = SPAdministrationWebApplication.Local;
                SPFarm localFarm = SPFarm.Local;
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("BroadcastService", "Check", new string[] { localSite.Sites[0].Url });
                agentDetailsList.Add("Central Admin Url", localSite.Sites[0].Url);
                agentDetailsList.Add("Farm Id", localFarm.Id.ToString());
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("BroadcastService", "Agent Farm ID", new string[] { localFarm.Id.ToString() });
                agentDetailsList.Add("SharePoint Version", localFarm.BuildVersion.ToString());
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("BroadcastService", "Agent Version", new string[] { localFarm.BuildVersion.ToString() });
                agentDetailsList.Add("Agent Id", Guid.NewGuid().ToString());
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("BroadcastService", "Agent User Name", new string[] { Environment.UserName });
                agentDetailsList.Add("Agent User Name", Environment.UserDomainName + "\\" + Environment.UserName);
                try
                {
                    EvalChecker.CheckEval(false, false, null, false);
                }
                catch(System.Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetLogger().WriteError("BroadcastService", "GetAgentDetails()", new String[] { "Check License", ex.Message });
                }
                agentDetailsList.Add("Eval Type", Product.EvalType.ToString());
                agentDetailsList.Add("Agent Eval Type", Convert.ToString((int)Product.EvalType));
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("BroadcastService", "Product Eval Type", new string[] { Product.EvalType.ToString() });                
                return agentDetailsList;
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("BroadcastService", "GetAgentDetails()", new string[] { exception.Message });
                return agentDetailsList;
            }
         
        }
        public bool  IsAgentAvailable()
        {
            ErrorLogHost.ErrorLogger.GetLogger().WriteError("BroadcastService", "GetAgentDetails()", new string[] { "Agent exist" });
            return true;
        }
    }
}
