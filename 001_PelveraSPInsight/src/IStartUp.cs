/*
 * Contract a startup target implements to show a DLL name, to show licence status, type and
 * holder, and to close.
 */
namespace Pelvera.SPInsight
{
    public interface IStartUp
    {
        void UpdateUI(string dllName);
        void UpdateLicenceUI(string status, string licenseType, string licensedTo);
        void Close();
    }
}
