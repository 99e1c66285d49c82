/*
 * Shows a trial notice with the caller's message and three choices. Continue Trial and Enter
 * License both close the dialog with OK, and disableContinue lets the caller grey out Continue.
 * Enter License finds the license manager's folder in the registry and starts it, reporting a
 * missing entry or a failed launch in a message box. Buy opens the purchase page.
 */
namespace PluralEyesVegas9
{
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Drawing;
    using System.Windows.Forms;
    using System.Resources;

    using Microsoft.Win32;

    public class TrialManagerForm : Form
    {
        /// <summary>
        /// Operating system bitness flags from the caller; only the Buy handler reads them.
        /// </summary>
        private bool _is32BitOS;
        private bool _isWoW64;

        private IContainer components;
        private Label daysleftLabel;
        private Button buyButton;
        private Button licenseButton;
        private Button continueButton;

        public TrialManagerForm(string msg, bool is32BitOS, bool isWow64)
        {
            this.InitializeComponent();
            this._is32BitOS = is32BitOS;
            this._isWoW64 = isWow64;

            this.daysleftLabel.Text = msg;
            // Enter License also closes with OK, after its click handler has tried the launch,
            // whether that worked or not.
            this.continueButton.DialogResult = DialogResult.OK;
            this.licenseButton.DialogResult = DialogResult.OK;
            this.AcceptButton = this.continueButton;
        }

        /// <summary>
        /// With Continue disabled, Enter still presses the accept button but does nothing.
        /// </summary>
        public void disableContinue()
        {
            this.continueButton.Enabled = false;
        }

        // *** EVENT HANDLERS ***

        private void licenseButton_Click(object sender, EventArgs e)
        {
            // Kept outside the try so the Win32 error message can show the path that failed.
            string pathStr = "";
            try 
            {
                // read registry for install dir for path to license manager
                RegistryKey hKey = Registry.LocalMachine.OpenSubKey(@"Software\Singular Software\PluralEyes");
                // A missing key and a missing LMDir value both end in the same "could not be
                // found" box.
                if (hKey == null) { 
                   throw new RegKeyMissingException();            
                }
                object lmDir = hKey.GetValue("LMDir");
                pathStr = (lmDir == null) ? null : lmDir.ToString();
                if (pathStr == null) {
                   hKey.Close();
                   throw new RegKeyMissingException();            
                }
                hKey.Close();
                // Example: LMDir "C:\LM" gives "C:\LM\PluralEyes License Manager.exe".
                pathStr += @"\PluralEyes License Manager.exe";
                Process.Start(pathStr);
            }
            catch (RegKeyMissingException)
            {
                MessageBox.Show("The license manager could not be found.", "PluralEyes License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            catch (System.ComponentModel.Win32Exception ex)
            {
                // Process.Start throws this when the file cannot be started, for example when it
                // does not exist at that path.
                MessageBox.Show(ex.Message+"\n"+pathStr, "PluralEyes License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void buyButton_Click(object sender, EventArgs e)
        {
            // Either way the purchase page opens in the default browser.
            if (this._isWoW64 || this._is32BitOS)
            {
                Process.Start("http://www.av-tools-vendor.example/buy.html");
            }
            else
            {
                Process.Start("http://www.av-tools-vendor.example/buy.html");
            }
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
            ComponentResourceManager resources = new ComponentResourceManager(typeof(TrialManagerForm));
            this.daysleftLabel = new Label();
            this.buyButton = new Button();
            this.licenseButton = new Button();
            this.continueButton = new Button();
            base.SuspendLayout();
            this.daysleftLabel.AutoSize = true;
            this.daysleftLabel.Font = new Font("Microsoft Sans Serif", 10f, FontStyle.Regular, GraphicsUnit.Point, 0);
            this.daysleftLabel.Location = new Point(27, 0x20);
            this.daysleftLabel.Name = "daysleftLabel";
            this.daysleftLabel.Size = new Size(0xe2, 0x22);
            this.daysleftLabel.TabIndex = 0;
            this.daysleftLabel.Text = "PluralEyes is running in trial mode.\r\nYou have 0 evaluation days left.";
            this.buyButton.Location = new Point(12, 0x60);
            this.buyButton.Name = "buyButton";
            this.buyButton.Size = new Size(0x4b, 0x17);
            this.buyButton.TabIndex = 2;
            this.buyButton.Text = "&Buy";
            this.buyButton.UseVisualStyleBackColor = true;
            this.buyButton.Click += new EventHandler(this.buyButton_Click);
            this.licenseButton.Location = new Point(0x5d, 0x60);
            this.licenseButton.Name = "licenseButton";
            this.licenseButton.Size = new Size(0x55, 0x17);
            this.licenseButton.TabIndex = 3;
            this.licenseButton.Text = "Enter &License";
            this.licenseButton.UseVisualStyleBackColor = true;
            this.licenseButton.Click += new EventHandler(this.licenseButton_Click);
            this.continueButton.Location = new Point(0xb8, 0x60);
            this.continueButton.Name = "continueButton";
            this.continueButton.Size = new Size(0x57, 0x17);
            this.continueButton.TabIndex = 1;
            this.continueButton.Text = "&Continue Trial";
            this.continueButton.UseVisualStyleBackColor = true;
            this.AcceptButton = this.continueButton;
            base.AutoScaleDimensions = new SizeF(6f, 13f);
            base.AutoScaleMode = AutoScaleMode.Font;
            base.ClientSize = new Size(0x11f, 0x87);
            base.Controls.Add(this.continueButton);
            base.Controls.Add(this.licenseButton);
            base.Controls.Add(this.buyButton);
            base.Controls.Add(this.daysleftLabel);
            base.Icon = (Icon) resources.GetObject("$this.Icon");
            base.MaximizeBox = false;
            base.MinimizeBox = false;
            base.Name = "TrialManagerForm";
            base.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "PluralEyes Trial Version";
            base.ResumeLayout(false);
            base.PerformLayout();
        }
    }
}
