// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): the rest of the
// four-part version a site reports (for example 15.0.4569.1000), which the desktop app's report options
// store as the source's full server version.
namespace Pelvera.SharePoint.Remoting
{
    public partial class SPVersion
    {
        public int Minor { get { return this.Version == null ? 0 : this.Version.Minor; } }
        public int Phase { get { return this.Version == null || this.Version.Build < 0 ? 0 : this.Version.Build; } }
        public int Increment { get { return this.Version == null || this.Version.Revision < 0 ? 0 : this.Version.Revision; } }
    }
}
