/*
 * Service entry point that runs AgentService with the command-line arguments.
 */
using System;
using System.Windows.Forms;
using System.ServiceProcess;
using AgentHost;

namespace ServiceHost
{
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            try
            {
                ServiceBase.Run(new AgentService(args));
            }
            catch (Exception ex)
            {
                // Any start-up exception is shown in a message box rather than rethrown.
                MessageBox.Show(ex.Message);
            }
        }
    }
}
