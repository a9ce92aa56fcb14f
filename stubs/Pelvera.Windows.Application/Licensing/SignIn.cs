// Stands in for the sign-in and online licence service whose data the desktop app's report
// options read (who is signed in and whether that user's licence allows the widest scopes).
// No such service is had here: nobody is signed in, and the trial licence always refuses.
namespace Pelvera.Windows.Application.Licensing
{
    public partial class SignInInfo
    {
        public SignedInUser user { get { return null; } }
    }

    public partial class SignedInUser
    {
        public UserLicence LicenceInfo { get { return null; } }
    }

    public partial class UserLicence
    {
        public bool IsTrial2 { get { return false; } }
    }
}
