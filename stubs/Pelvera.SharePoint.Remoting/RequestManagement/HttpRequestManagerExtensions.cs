// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): the form of
// HttpRequestManager.Connect that hands the failure message back as an out argument.
namespace Pelvera.SharePoint.Remoting.RequestManagement
{
    public static partial class HttpRequestManagerExtensions
    {
        public static SPWeb Connect(this HttpRequestManager manager, string url, out string message, System.Windows.Forms.Form form = null)
        {
            message = "";
            return manager.Connect(url, ref message, form);
        }
    }
}
