namespace SPInsightPlatformSupport
{
    partial class SPInsightPlatformSupport
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.sharepointserver = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.okButton = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // sharepointserver
            // 
            this.sharepointserver.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.sharepointserver.FormattingEnabled = true;
            this.sharepointserver.Items.AddRange(new object[] {
            "SharePoint 2007",
            "SharePoint 2010",
            "SharePoint 2013"});
            this.sharepointserver.Location = new System.Drawing.Point(95, 47);
            this.sharepointserver.Name = "sharepointserver";
            this.sharepointserver.Size = new System.Drawing.Size(170, 21);
            this.sharepointserver.TabIndex = 0;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(30, 50);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(59, 13);
            this.label1.TabIndex = 1;
            this.label1.Text = "SharePoint";
            // 
            // okButton
            // 
            this.okButton.Location = new System.Drawing.Point(174, 88);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(75, 23);
            this.okButton.TabIndex = 2;
            this.okButton.Text = "OK";
            this.okButton.UseVisualStyleBackColor = true;
            this.okButton.Click += new System.EventHandler(this.okButton_Click);
            // 
            // SPInsightPlatformSupport
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(283, 151);
            this.Controls.Add(this.okButton);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.sharepointserver);
            this.Name = "SPInsightPlatformSupport";
            this.Text = "SPInsight";
            this.Load += new System.EventHandler(this.SPInsightPlatformSupport_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.ComboBox sharepointserver;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button okButton;
    }
}
