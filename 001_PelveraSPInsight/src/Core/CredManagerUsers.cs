namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// A user whose profile is kept in the stored credential cache (Windows Credential Manager),
    /// as RegisterAgent lists them beside the profile names ProfileManager returns.
    /// </summary>
    public class CredManagerUsers
    {
    }
}
