namespace AgentHost
{
    using System;
    using System.ServiceProcess;
    using System.Windows.Forms;

    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            ServiceBase.Run(new AgentService(args));
        }

    }
}
