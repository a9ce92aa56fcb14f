using Pelvera.SPInsight.Pages;

namespace Pelvera.SPInsight
{
    /// <summary>The settings page the main frame shows from the SQL connection status dialog.</summary>
    public partial class Home
    {
        public Settings SettingsPage { get; set; }
    }
}
