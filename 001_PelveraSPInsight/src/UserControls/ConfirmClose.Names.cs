using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>The confirmation's message text under the names the pages set it by.</summary>
    public partial class ConfirmClose
    {
        internal TextBlock MessageText
        {
            get { return txtMessage; }
        }

        internal TextBlock contentText
        {
            get { return txtMessage; }
        }

        internal TextBlock jobAlertMsg
        {
            get { return txtMessage; }
        }

        internal TextBlock ErrorMessage
        {
            get { return txtMessage; }
        }

        internal TextBlock tbkMessage
        {
            get { return txtMessage; }
        }
    }
}
