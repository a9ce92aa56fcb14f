/*
 * Chooses Windows (0) or SQL Server (1) authentication.
 */
namespace Pelvera.SPInsight.UserControls
{
    public enum AuthenticationMode
    {
        WindowsAuthentication = 0,
        SqlServerAuthenctication = 1
    }
}
