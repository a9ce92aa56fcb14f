namespace AgentHost
{
    using BririVan.Core;
    using BririVan.Watchdog;
    using System;
    using System.ComponentModel;
    using System.Windows.Forms;
    using System.ServiceProcess;

    internal class AgentService : ServiceBase
    {
        private ProductDetails _product;
        private IContainer components;

        public AgentService(string[] args)
        {
            try
            {
                this.InitializeComponent();
            }
            catch(Exception ex)
            {
                MessageBox.Show("Here " + ex.Message);
            }
        }

        protected override void OnStart(string[] args)
        {
            try
            {
                ServiceInitializer.Start();
            }
            catch(Exception ex)
            {
                MessageBox.Show("OnStart" + ex.Message);
            }
        }

        protected override void OnStop()
        {
            ErrorLogHost.ErrorLogger.GetLogger().WriteError("GenC2Service", "OnStop", new string[] { "Agent service is shut down" });
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ServiceName = "DockitSPMgrService";
        }        
    }
}
