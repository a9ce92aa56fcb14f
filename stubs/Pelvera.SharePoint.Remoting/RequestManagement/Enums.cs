// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): the enums of
// Pelvera.SharePoint.Remoting.RequestManagement, with the names the desktop parts use.
// SPAuthenticationMode's first two values follow the connect dialog: item 0 ("Windows
// Authentication") is the default mode and item 1 is the network credential.
namespace Pelvera.SharePoint.Remoting.RequestManagement
{
    /// <summary>How HttpRequestManager signs in to a site.</summary>
    public enum SPAuthenticationMode
    {
        /// <summary>Integrated Windows sign-in (NTLM/Negotiate) with the given or the current user's credentials.</summary>
        Default = 0,
        /// <summary>The given user name and password, sent by NTLM.</summary>
        UsingNetworkCredential = 1,
        /// <summary>The given user name and password, sent by Kerberos (Negotiate).</summary>
        UsingNetworkCredentialWithKerberos = 2,
        /// <summary>Windows sign-in: NTLM, Negotiate, Digest or Basic, whichever the site asks for.</summary>
        Windows = 3,
        /// <summary>Forms sign-in through the site's Authentication.asmx; the session cookie is kept.</summary>
        Forms = 4,
        /// <summary>No credentials.</summary>
        Anonymous = 5,
        /// <summary>Claims sign-in with the given Windows credentials; the FedAuth cookie is kept.</summary>
        Claims = 6,
        /// <summary>Claims sign-in of a SharePoint 2010 site through the browser (no user name or password).</summary>
        Claims2010 = 7,
        /// <summary>Sign-in at a security token service (see StsProvider); the caller supplies its cookies.</summary>
        Credentials = 8
    }

    /// <summary>The security token service a claims site signs in through.</summary>
    public enum StsProvider
    {
        None = 0,
        ADFS = 1,
        WebSSO = 2
    }

    /// <summary>What the name given to QueryUserID is matched against.</summary>
    public enum UserIDQueryType
    {
        /// <summary>The login name as the site stores it (for example DOMAIN\user or i:0#.w|domain\user).</summary>
        LoginName = 0,
        /// <summary>The display name.</summary>
        UserName = 1,
        /// <summary>DOMAIN\user, also matched inside a claims login name.</summary>
        NetbiosDomainAndUsername = 2,
        /// <summary>The login name among the users of the web only (not the whole site collection).</summary>
        SPWebUsers = 3
    }

    /// <summary>What an address given to SPWeb.GetRemoteObject points at.</summary>
    public enum RemoteObjectType
    {
        Unknown = 0,
        Invalid = 1,
        WebsiteObject = 2,
        SiteObject = 3,
        SiteSubscriptionObject = 4,
        List = 5,
        Folder = 6,
        File = 7
    }

    /// <summary>The kind of request CancelRequest stops.</summary>
    public enum RequestType
    {
        All = 0,
        Soap = 1,
        Others = 2
    }
}
