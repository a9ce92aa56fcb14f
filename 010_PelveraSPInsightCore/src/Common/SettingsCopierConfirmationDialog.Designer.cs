namespace Pelvera.SPInsight.Core.Common
{
    partial class SettingsCopierConfirmationDialog
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SettingsCopierConfirmationDialog));
            this.MoveButton = new System.Windows.Forms.Button();
            this.QueryTypePictureBox = new System.Windows.Forms.PictureBox();
            this.CopyButton = new System.Windows.Forms.Button();
            this.QueryLabel = new System.Windows.Forms.Label();
            this.CloseButton = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.QueryTypePictureBox)).BeginInit();
            this.SuspendLayout();
            // 
            // MoveButton
            // 
            this.MoveButton.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.MoveButton.Location = new System.Drawing.Point(265, 55);
            this.MoveButton.Name = "MoveButton";
            this.MoveButton.Size = new System.Drawing.Size(67, 23);
            this.MoveButton.TabIndex = 27;
            this.MoveButton.Text = "&Move";
            this.MoveButton.Click += new System.EventHandler(this.MoveButton_Click);
            // 
            // QueryTypePictureBox
            // 
            this.QueryTypePictureBox.Location = new System.Drawing.Point(8, 9);
            this.QueryTypePictureBox.Name = "QueryTypePictureBox";
            this.QueryTypePictureBox.Size = new System.Drawing.Size(38, 37);
            this.QueryTypePictureBox.TabIndex = 28;
            this.QueryTypePictureBox.TabStop = false;
            // 
            // CopyButton
            // 
            this.CopyButton.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.CopyButton.Location = new System.Drawing.Point(168, 55);
            this.CopyButton.Name = "CopyButton";
            this.CopyButton.Size = new System.Drawing.Size(67, 23);
            this.CopyButton.TabIndex = 24;
            this.CopyButton.Text = "&Copy";
            this.CopyButton.Click += new System.EventHandler(this.CopyButton_Click);
            // 
            // QueryLabel
            // 
            this.QueryLabel.Location = new System.Drawing.Point(52, 9);
            this.QueryLabel.Name = "QueryLabel";
            this.QueryLabel.Size = new System.Drawing.Size(576, 42);
            this.QueryLabel.TabIndex = 25;
            this.QueryLabel.Text = resources.GetString("QueryLabel.Text");
            // 
            // CloseButton
            // 
            this.CloseButton.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.CloseButton.Location = new System.Drawing.Point(362, 55);
            this.CloseButton.Name = "CloseButton";
            this.CloseButton.Size = new System.Drawing.Size(67, 23);
            this.CloseButton.TabIndex = 26;
            this.CloseButton.Text = "C&lose";
            this.CloseButton.Click += new System.EventHandler(this.CloseButton_Click);
            // 
            // SettingsCopierConfirmationDialog
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(636, 86);
            this.Controls.Add(this.MoveButton);
            this.Controls.Add(this.QueryTypePictureBox);
            this.Controls.Add(this.CopyButton);
            this.Controls.Add(this.QueryLabel);
            this.Controls.Add(this.CloseButton);
            this.Name = "SettingsCopierConfirmationDialog";
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "SettingsCopierConfirmationDialog";
            this.TopMost = true;
            ((System.ComponentModel.ISupportInitialize)(this.QueryTypePictureBox)).EndInit();
            this.ResumeLayout(false);
        }

        internal System.Windows.Forms.Button MoveButton;
        internal System.Windows.Forms.PictureBox QueryTypePictureBox;
        internal System.Windows.Forms.Button CopyButton;
        internal System.Windows.Forms.Label QueryLabel;
        internal System.Windows.Forms.Button CloseButton;
    }
}
