/*
 * Contract to add a profile from a user name and password, or to remove it.
 */
namespace Pelvera.SPInsight.UserControls
{
    public interface IProfile
    {
        void AddProfile(string userName, string password);
        void RemoveProfile();
    }
    
}
