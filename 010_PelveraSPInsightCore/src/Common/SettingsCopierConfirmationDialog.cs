/*
 * A modal prompt that offers Copy, Move or Close, records the choice as a
 * SettingsCopierConfirmationType and closes with OK for each button. Callers read
 * SettingsCopierConfirmationDialogResult after ShowDialog returns. If the window is closed without
 * a button, ShowDialog reports Cancel and the stored choice keeps its CopySettings default.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Pelvera.SPInsight.Core.Common
{
    public partial class SettingsCopierConfirmationDialog : Form
    {
        SettingsCopierConfirmationType mSettingsCopierConfirmationDialogResult = SettingsCopierConfirmationType.CopySettings;
        public SettingsCopierConfirmationDialog()
        {
            InitializeComponent();
            // Draws the question icon at 16x16 into a new bitmap, so the temporary Icon can be
            // disposed right after ToBitmap.
            using (Icon questionIcon = new Icon(SystemIcons.Question, 16, 16))
            {
                this.QueryTypePictureBox.Image = questionIcon.ToBitmap();
            }
        }

        private void CopyButton_Click(object sender, EventArgs e)
        {
            mSettingsCopierConfirmationDialogResult = SettingsCopierConfirmationType.CopySettings;
            DialogResult = DialogResult.OK;
            this.Close();
        }

        private void MoveButton_Click(object sender, EventArgs e)
        {
            mSettingsCopierConfirmationDialogResult = SettingsCopierConfirmationType.MoveSettings;
            DialogResult = DialogResult.OK;
            this.Close();
        }

        private void CloseButton_Click(object sender, EventArgs e)
        {
            mSettingsCopierConfirmationDialogResult = SettingsCopierConfirmationType.LeaveAsIs;
            DialogResult = DialogResult.OK;
            this.Close();
        }

        public SettingsCopierConfirmationType SettingsCopierConfirmationDialogResult
        {
            get
            {
                return mSettingsCopierConfirmationDialogResult;
            }
        }
    }
}
