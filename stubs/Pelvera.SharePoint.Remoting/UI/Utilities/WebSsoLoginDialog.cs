// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): the web single
// sign-on dialog Pelvera.SharePoint.Remoting.UI.Utilities.WebSsoLoginDialog. A small WinForms
// dialog that asks for the login of a federated site; its run button signs in at the site's
// address with what was typed and closes with OK once the site accepts it.
using System;
using System.Drawing;
using System.Net;
using System.Windows.Forms;

namespace Pelvera.SharePoint.Remoting.UI.Utilities
{
    public partial class WebSsoLoginDialog : Form
    {
        private readonly TextBox userNameTextBox = new TextBox();
        private readonly TextBox passwordTextBox = new TextBox();
        private readonly Label statusLabel = new Label();
        private readonly Button runButton = new Button();
        private readonly Button cancelButton = new Button();

        public WebSsoLoginDialog(string siteUrl)
        {
            this.SiteUrl = siteUrl;
            this.Cookies = new CookieContainer();

            this.Text = "Sign in to " + siteUrl;
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ClientSize = new Size(380, 170);

            var siteLabel = new Label { Text = siteUrl, Location = new Point(12, 12), Size = new Size(356, 20), AutoEllipsis = true };
            var userLabel = new Label { Text = "User name:", Location = new Point(12, 44), Size = new Size(90, 20) };
            var passwordLabel = new Label { Text = "Password:", Location = new Point(12, 74), Size = new Size(90, 20) };
            this.userNameTextBox.Location = new Point(108, 42);
            this.userNameTextBox.Size = new Size(260, 20);
            this.passwordTextBox.Location = new Point(108, 72);
            this.passwordTextBox.Size = new Size(260, 20);
            this.passwordTextBox.UseSystemPasswordChar = true;
            this.statusLabel.Location = new Point(12, 102);
            this.statusLabel.Size = new Size(356, 28);
            this.statusLabel.ForeColor = Color.DarkRed;
            this.runButton.Text = "&Sign in";
            this.runButton.Location = new Point(212, 136);
            this.runButton.Size = new Size(75, 24);
            this.runButton.Click += this.RunButtonClick;
            this.cancelButton.Text = "Cancel";
            this.cancelButton.Location = new Point(293, 136);
            this.cancelButton.Size = new Size(75, 24);
            this.cancelButton.DialogResult = DialogResult.Cancel;

            this.Controls.AddRange(new Control[] { siteLabel, userLabel, this.userNameTextBox, passwordLabel, this.passwordTextBox, this.statusLabel, this.runButton, this.cancelButton });
            this.AcceptButton = this.runButton;
            this.CancelButton = this.cancelButton;
        }

        private string SiteUrl { get; set; }

        /// <summary>The caption of the button that signs in and goes on (for example "&amp;Export").</summary>
        public string RunOperationName
        {
            get { return this.runButton.Text; }
            set { this.runButton.Text = value; }
        }

        /// <summary>The login the site accepted, and the cookies it set.</summary>
        internal NetworkCredential Credentials { get; private set; }

        internal CookieContainer Cookies { get; private set; }

        private void RunButtonClick(object sender, EventArgs e)
        {
            var credential = new NetworkCredential(this.userNameTextBox.Text, this.passwordTextBox.Text);
            try
            {
                var request = (HttpWebRequest)WebRequest.Create(this.SiteUrl);
                request.Method = "GET";
                request.CookieContainer = this.Cookies;
                request.Credentials = credential;
                request.AllowAutoRedirect = true;
                request.Timeout = 60000;
                using (request.GetResponse())
                {
                }
                this.Credentials = credential;
                this.DialogResult = DialogResult.OK;
                this.Close();
            }
            catch (Exception ex)
            {
                this.statusLabel.Text = ex.Message;
            }
        }
    }
}
