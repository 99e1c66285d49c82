/*
 * Shows release notes in an embedded browser. The constructor accepts only an https link, the
 * browser navigates to it when the form loads, OK closes the dialog, and a link label opens the
 * product page in the default browser.
 */
namespace PluralEyesVegas9
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;
    using System.Resources;

    public class ReleaseNotesForm : Form
    {
        private string _url;
        private IContainer components;
        private WebBrowser webBrowser1;
        private Button okButton;
        private LinkLabel productPageLinkLabel;

        public ReleaseNotesForm(string url)
        {
            // Release notes open only from an https link; the update checks log the refusal.
            if (new Uri(url).Scheme != Uri.UriSchemeHttps)
            {
                // Thrown before InitializeComponent, so a rejected link never creates controls. A
                // relative or malformed string already throws inside new Uri.
                throw new UriFormatException("Release notes link is not https: " + url);
            }
            this.InitializeComponent();
            this._url = url;
            this.AcceptButton = this.okButton;
            this.okButton.DialogResult = DialogResult.OK;
        }

        void ReleaseNotesForm_Load(object sender, EventArgs e)
        {
            // Navigation starts only at Load, so the page request begins when the dialog is about
            // to show.
            webBrowser1.Navigate(_url);
        }

        private void productPageLinkLabel_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            System.Diagnostics.Process.Start("http://www.av-tools-vendor.example/autosync/");
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }

            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ReleaseNotesForm));
            this.webBrowser1 = new System.Windows.Forms.WebBrowser();
            this.okButton = new System.Windows.Forms.Button();
            this.productPageLinkLabel = new System.Windows.Forms.LinkLabel();
            this.SuspendLayout();
            // 
            // webBrowser1
            // 
            this.webBrowser1.Location = new System.Drawing.Point(12, 12);
            this.webBrowser1.MinimumSize = new System.Drawing.Size(20, 20);
            this.webBrowser1.Name = "webBrowser1";
            this.webBrowser1.Size = new System.Drawing.Size(432, 266);
            this.webBrowser1.TabIndex = 0;
            // 
            // okButton
            // 
            this.okButton.Location = new System.Drawing.Point(191, 318);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(75, 23);
            this.okButton.TabIndex = 1;
            this.okButton.Text = "OK";
            this.okButton.UseVisualStyleBackColor = true;
            // 
            // productPageLinkLabel
            // 
            this.productPageLinkLabel.AutoSize = true;
            this.productPageLinkLabel.Location = new System.Drawing.Point(156, 290);
            this.productPageLinkLabel.Name = "productPageLinkLabel";
            this.productPageLinkLabel.Size = new System.Drawing.Size(144, 13);
            this.productPageLinkLabel.TabIndex = 2;
            this.productPageLinkLabel.TabStop = true;
            this.productPageLinkLabel.Text = "Visit PluralEyes product page";
            this.productPageLinkLabel.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.productPageLinkLabel_LinkClicked);
            // 
            // ReleaseNotesForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(456, 353);
            this.Controls.Add(this.productPageLinkLabel);
            this.Controls.Add(this.okButton);
            this.Controls.Add(this.webBrowser1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "ReleaseNotesForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Release Notes";
            this.Load += new System.EventHandler(this.ReleaseNotesForm_Load);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
