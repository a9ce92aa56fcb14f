using Microsoft.AspNet.SignalR;
using Microsoft.Owin.Cors;
using Owin;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// OWIN startup of the hub server that MainWindow.StartServer starts with
    /// WebApp.Start("http://localhost:8080"): the job runner reports progress to MyHub at /signalr.
    /// </summary>
    public class Startup
    {
        public void Configuration(IAppBuilder app)
        {
            app.UseCors(CorsOptions.AllowAll);
            app.MapSignalR();
        }
    }
}
