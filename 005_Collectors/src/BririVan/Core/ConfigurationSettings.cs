/*
 * Windows Forms dialog that asks for a port number and accepts it only when the text parses, is
 * not negative, and can be bound locally. On success the value goes into _portNumber and
 * DialogResult becomes OK, which closes a modal dialog. Otherwise an error icon marks the text box
 * until the text changes. Cancel closes the dialog through the button's own DialogResult.
 */
using System;
using System.ComponentModel;
using System.Net;
using System.Net.Sockets;
using System.Windows.Forms;

namespace BririVan.Core
{
    public class ConfigurationSettings : Form
    {
        #region Fields

        /// <summary>
        /// Stays null until OK succeeds, so read it only after the dialog returns DialogResult.OK.
        /// </summary>
        public int? _portNumber;
        private System.Windows.Forms.Label PortLabel;
        internal System.Windows.Forms.GroupBox separatorBelowBanner;
        internal System.Windows.Forms.Label bannerLabel;
        internal System.Windows.Forms.Panel actionPanel;
        internal System.Windows.Forms.Button okButton;
        internal System.Windows.Forms.GroupBox separatorTop;
        internal System.Windows.Forms.Button cancelButton;
        private TextBox PortNumberTextBox;
        private ErrorProvider ErrorProvider;
        private IContainer components;

        #endregion

        #region Constructors

        public ConfigurationSettings()
        {
            InitializeComponent();
        }
        #endregion

        #region Events

        void OKButon_Click(object sender, EventArgs e)
        {
            bool result = false;
            if (string.IsNullOrEmpty(PortNumberTextBox.Text) == false)
            {
                int portNumber;
                // Zero passes both checks, because binding port 0 lets the system pick any free
                // port.
                if (!int.TryParse(PortNumberTextBox.Text, out portNumber))
                    ErrorProvider.SetError(PortNumberTextBox, "Enter a valid agent port number.");
                else if ((portNumber < 0))
                    ErrorProvider.SetError(PortNumberTextBox, "Enter a valid agent port number.");
                else if ((CheckPortUsage(PortNumberTextBox.Text) == true))
                {
                    _portNumber = portNumber;
                    result = true;
                }
                else
                    ErrorProvider.SetError(PortNumberTextBox, "Given port number is already exist.");
            }
            else
                ErrorProvider.SetError(PortNumberTextBox, "Please provide port number.");
            // A failed check leaves DialogResult unset, and the OK button sets none itself, so the
            // dialog stays open for correction.
            if (result == true)
                this.DialogResult = DialogResult.OK;
        }
        /// <summary>
        /// Probes the port by binding a TcpClient to it on all local addresses and closing it at
        /// once. Any exception gives false, such as a port already bound or a number above 65535
        /// rejected by IPEndPoint.
        /// </summary>
        public static bool CheckPortUsage(string portNumber)
        {
            try
            {
                TcpClient client = new TcpClient(new IPEndPoint(IPAddress.Any, Convert.ToInt32(portNumber)));
                client.Close();
                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Clears the error as soon as the user edits the text.
        /// </summary>
        void PortText_TextChanged(object sender, EventArgs e)
        {
            ErrorProvider.Clear();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();
            base.Dispose(disposing);
        }
        #endregion
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.PortLabel = new System.Windows.Forms.Label();
            this.separatorBelowBanner = new System.Windows.Forms.GroupBox();
            this.bannerLabel = new System.Windows.Forms.Label();
            this.actionPanel = new System.Windows.Forms.Panel();
            this.okButton = new System.Windows.Forms.Button();
            this.separatorTop = new System.Windows.Forms.GroupBox();
            this.cancelButton = new System.Windows.Forms.Button();
            this.PortNumberTextBox = new System.Windows.Forms.TextBox();
            this.ErrorProvider = new System.Windows.Forms.ErrorProvider(this.components);
            this.actionPanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ErrorProvider)).BeginInit();
            this.SuspendLayout();
            // 
            // PortLabel
            // 
            this.PortLabel.AutoSize = true;
            this.PortLabel.Location = new System.Drawing.Point(12, 59);
            this.PortLabel.Name = "PortLabel";
            this.PortLabel.Size = new System.Drawing.Size(69, 13);
            this.PortLabel.TabIndex = 0;
            this.PortLabel.Text = "Port Number:";
            // 
            // separatorBelowBanner
            // 
            this.separatorBelowBanner.Dock = System.Windows.Forms.DockStyle.Top;
            this.separatorBelowBanner.Location = new System.Drawing.Point(0, 40);
            this.separatorBelowBanner.Name = "Seperator2";
            this.separatorBelowBanner.Size = new System.Drawing.Size(320, 4);
            this.separatorBelowBanner.TabIndex = 23;
            this.separatorBelowBanner.TabStop = false;
            // 
            // bannerLabel
            // 
            this.bannerLabel.Dock = System.Windows.Forms.DockStyle.Top;
            this.bannerLabel.Location = new System.Drawing.Point(0, 0);
            this.bannerLabel.Name = "BannerLabel";
            this.bannerLabel.Size = new System.Drawing.Size(320, 40);
            this.bannerLabel.TabIndex = 22;
            this.bannerLabel.Text = "This configuration dialog will used to host a service. Specify a relevant value t" +
                "o host the service.";
            // 
            // actionPanel
            // 
            this.actionPanel.Controls.Add(this.okButton);
            this.actionPanel.Controls.Add(this.separatorTop);
            this.actionPanel.Controls.Add(this.cancelButton);
            this.actionPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.actionPanel.Location = new System.Drawing.Point(0, 85);
            this.actionPanel.Name = "ActionPanel";
            this.actionPanel.Size = new System.Drawing.Size(320, 36);
            this.actionPanel.TabIndex = 31;
            // 
            // okButton
            // 
            this.okButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.okButton.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.okButton.Location = new System.Drawing.Point(152, 8);
            this.okButton.Name = "OKButon";
            this.okButton.Size = new System.Drawing.Size(75, 23);
            this.okButton.TabIndex = 1;
            this.okButton.Text = "OK";
            this.okButton.Click += new System.EventHandler(this.OKButon_Click);
            // 
            // separatorTop
            // 
            this.separatorTop.Dock = System.Windows.Forms.DockStyle.Top;
            this.separatorTop.Location = new System.Drawing.Point(0, 0);
            this.separatorTop.Name = "Seperator1";
            this.separatorTop.Size = new System.Drawing.Size(320, 4);
            this.separatorTop.TabIndex = 0;
            this.separatorTop.TabStop = false;
            // 
            // cancelButton
            // 
            this.cancelButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.cancelButton.Location = new System.Drawing.Point(236, 8);
            this.cancelButton.Name = "CancelButton";
            this.cancelButton.Size = new System.Drawing.Size(75, 23);
            this.cancelButton.TabIndex = 2;
            this.cancelButton.Text = "Cancel";
            // 
            // PortNumberTextBox
            // 
            this.PortNumberTextBox.Location = new System.Drawing.Point(118, 56);
            this.PortNumberTextBox.Name = "PortNumberTextBox";
            this.PortNumberTextBox.Size = new System.Drawing.Size(184, 20);
            this.PortNumberTextBox.TabIndex = 32;
            this.PortNumberTextBox.TextChanged += new System.EventHandler(this.PortText_TextChanged);
            // 
            // ErrorProvider
            // 
            this.ErrorProvider.ContainerControl = this;
            // 
            // ConfigurationSettings
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(320, 121);
            this.Controls.Add(this.PortNumberTextBox);
            this.Controls.Add(this.separatorBelowBanner);
            this.Controls.Add(this.bannerLabel);
            this.Controls.Add(this.actionPanel);
            this.Controls.Add(this.PortLabel);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ConfigurationSettings";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Configuration Settings for GenC2 Agent ";
            this.actionPanel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.ErrorProvider)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
