using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// The mail server dialog's name for the e-mail box of this page (EmailChkBx), which it clears
    /// when no mail server was set.
    /// </summary>
    public partial class SnapShotTaskSettings
    {
        internal CheckBox chkMail { get { return EmailChkBx; } }
    }
}
