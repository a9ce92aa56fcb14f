// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): some callers read
// QueryUserID's message and GetRemoteObject's type as out arguments, others as ref; these give
// the out form and hand on to SPWeb's ref form.
using Pelvera.SharePoint.Remoting.RequestManagement;

namespace Pelvera.SharePoint.Remoting
{
    public static partial class SPWebExtensions
    {
        public static string QueryUserID(this SPWeb web, string userName, UserIDQueryType queryType, out string message)
        {
            message = "";
            return web.QueryUserID(userName, queryType, ref message);
        }

        public static object GetRemoteObject(this SPWeb web, string url, out RemoteObjectType objectType)
        {
            objectType = RemoteObjectType.Unknown;
            return web.GetRemoteObject(url, ref objectType);
        }
    }
}
