using Pelvera.Windows.Application.Licensing;

namespace Pelvera.SPInsight
{
    // The signed-in user and the trial user the report options check before they allow the widest
    // scopes (the sign-in service is a stand-in under stubs/).
    public partial class Home
    {
        internal readonly SignInInfo loginInfo = new SignInInfo();
        internal readonly UserLicence trialUser = new UserLicence();
    }
}
