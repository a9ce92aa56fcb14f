using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// The names the callers give the message box's text and buttons.
    /// </summary>
    public partial class ReportMessageBox
    {
        internal TextBlock message { get { return messageTextBlock; } }
        internal TextBlock Message { get { return messageTextBlock; } }
        internal TextBlock tbxMessage { get { return messageTextBlock; } }
        internal TextBlock txtMessageBar { get { return messageTextBlock; } }
        internal Button OkButton { get { return okButton; } }
        internal Button Cancel { get { return cancelButton; } }
    }
}
