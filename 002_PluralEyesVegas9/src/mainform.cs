/*
 * Shows the main sync dialog: the app version, a summary of the saved sync options, and Sync and
 * Cancel buttons that close the form with OK or Cancel. Change... opens a settings dialog, and the
 * summary is rebuilt from saved settings when it closes. On Load the form also starts an
 * asynchronous download of an update feed. If the feed reports a build number above AppInfo.Build,
 * the completion handler shows a release notes dialog for the feed's link. Every step of that
 * check is written to the logger given to the constructor. The help icon and F1 both open the help
 * page.
 */
namespace PluralEyesVegas9
{
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Drawing;
    using System.Windows.Forms;
    using System.Resources;

    using System.Xml;
    using System.Net;

    public class MainForm : Form
    {
        private IContainer components;
        private Button changeOptionsButton;
        private Button syncButton;
        private Button cancelButton;
        private Label PluralEyesLogo;
        private Label hline1;
        private Label optionsLabel1;
        private Label optionsLabel;
        private Label versionLabel;
        private PictureBox helpPictureBox;
        
        /// <summary>
        /// Given by the caller and set in the constructor, before Load can run; the update check
        /// writes its start, finish, errors and results here.
        /// </summary>
        ILogable logger;

        public MainForm(ILogable logger_instance)
        {
            this.InitializeComponent();

            // Enter presses Sync and Escape presses Cancel, so the keyboard closes the form with
            // OK or Cancel.
            this.AcceptButton = this.syncButton;
            this.CancelButton = this.cancelButton;
            this.cancelButton.DialogResult = DialogResult.Cancel;
            this.HelpRequested += new HelpEventHandler(this.myHelpRequestedHandler);

            this.logger = logger_instance;
        }

        private void changeOptionsButton_Click(object sender, EventArgs e)
        {
            using (SettingsForm settingsForm = new SettingsForm())
            {
                settingsForm.ShowDialog();
            }
            // Runs after the settings dialog closes, whatever its result, so the summary always
            // matches what is saved now.
            UpdateOptionsString();
        }

        private void MainForm_Load(object sender, EventArgs e)
        {
            versionLabel.Text = AppInfo.Version();
            UpdateOptionsString();

            // This code checks PluralEyes appcast for new version.
            WebClient webClient = new WebClient();
            Uri uri = new Uri("https://www.av-tools-vendor.example/pluraleyes/vegas/VegasAppcast.xml");

            // Specify that the OnAppCastInfoDownloaded method gets called
            // when the download completes.
            webClient.DownloadStringCompleted += 
                new DownloadStringCompletedEventHandler(
                OnAppCastInfoDownloaded);

            // The string downloaded can be almost any string format
            // including XML and HTML.
            webClient.DownloadStringAsync(uri);
            // DownloadStringAsync returns at once, so the form shows while the check is still
            // pending; the result arrives in OnAppCastInfoDownloaded.
            this.logger.LogStringWithTimestamp("Checking for updates: start\n");


        }

        /// <summary>
        /// Raised when the feed download ends. Because the download was started from Load, the
        /// handler runs on the UI thread, so it can show a modal dialog.
        /// </summary>
        void OnAppCastInfoDownloaded(Object sender, 
            DownloadStringCompletedEventArgs args)
        {
            // Cancelled and failed downloads return before the try block, so "finish" is never
            // logged for them.
            if (args.Cancelled == true)
            {
                return;
            }

            if (args.Error != null)
            {
                this.logger.LogStringWithTimestamp("Check for updates error: " + args.Error.ToString());
                return;
            }

            try
            {
                XmlDocument doc = new XmlDocument();
                // With no resolver, parsing does not fetch any external DTD or entity the feed
                // refers to.
                doc.XmlResolver = null;
                doc.LoadXml(args.Result);

                // select the element of the outer xml node
                XmlElement enclosure = (XmlElement)doc.SelectSingleNode(".//enclosure");
                // A missing enclosure element makes this line throw, and a missing attribute gives
                // an empty string that makes ToInt32 throw; both land in the catch below.
                string serverVersion = enclosure.GetAttribute("appcast:version");
                this.logger.LogStringB("AppCast version: " + enclosure.GetAttribute("appcast:version") + "\n");

                int serverInt = System.Convert.ToInt32(serverVersion);

                // Example: feed version 1250 against build 1200 shows the release notes; 1200 or
                // lower shows nothing.
                if (serverInt > AppInfo.Build)
                {
                    // get release notes url
                    XmlElement releaseNotesLink = (XmlElement)doc.SelectSingleNode(".//releaseNotesLink");
                    // If this link is not https, the ReleaseNotesForm constructor throws, the
                    // catch logs it and no dialog appears.
                    string rnURL = releaseNotesLink.InnerText;

                    // show release notes form. It will do by opening the url in a web browser control.
                    using (ReleaseNotesForm rnf = new ReleaseNotesForm(rnURL))
                    {
                        // Blocks this handler until the user closes the dialog; the log line after
                        // it is written only then.
                        rnf.ShowDialog();
                    }
                    this.logger.LogStringB("AppCast release notes dialog shown\n");
                }

            }
            catch (System.Exception ex)
            {
                this.logger.LogStringB("*****************\n");
                this.logger.LogStringB("* AppCast Error *\n");
                this.logger.LogStringB(ex.ToString() + "\n");
                this.logger.LogStringB("*****************\n");
            }
            finally
            {
                // Runs after a successful check, a check that found no newer build, and a check
                // that threw.
                this.logger.LogStringWithTimestamp("Checking for updates: finish\n");
            }
        }

        /// <summary>
        /// Builds one CRLF-ended line for each setting equal to 1, in fixed order. Example:
        /// chronological and correctdrift set gives "Events are chronological" then "Correct
        /// drift"; no setting at 1 gives "(none)". This replaces the designer placeholder text.
        /// </summary>
        private void UpdateOptionsString()
        {
            string theText = "";
            bool isAnyOptionsSet = false;

            if (global::PluralEyesVegas9.Properties.Settings.Default.chronological == 1)
            {
                isAnyOptionsSet = true;
                theText += "Events are chronological\r\n";
            }
            if (global::PluralEyesVegas9.Properties.Settings.Default.levelaudio == 1)
            {
                isAnyOptionsSet = true;
                theText += "Level audio\r\n";
            }
            if (global::PluralEyesVegas9.Properties.Settings.Default.usemarkers == 1)
            {
                isAnyOptionsSet = true;
                theText += "Use media markers\r\n";
            }
            if (global::PluralEyesVegas9.Properties.Settings.Default.tryreallyhard == 1)
            {
                isAnyOptionsSet = true;
                theText += "Try really hard\r\n";
            }
            if (global::PluralEyesVegas9.Properties.Settings.Default.noquantize == 1)
            {
                isAnyOptionsSet = true;
                theText += "Allow subframe audio offsets\r\n";
            }
            if (global::PluralEyesVegas9.Properties.Settings.Default.useMultiprocessing == 1)
            {
                isAnyOptionsSet = true;
                theText += "Enable multiprocessing\r\n";
            }
            if (global::PluralEyesVegas9.Properties.Settings.Default.correctdrift == 1)
            {
                isAnyOptionsSet = true;
                theText += "Correct drift\r\n";
            }
            if (!isAnyOptionsSet)
            {
                theText += "(none)";
            }
            this.optionsLabel.Text = theText;
        }

        private void helpPictureBox_Click(object sender, EventArgs e)
        {
            Process.Start("http://www.av-tools-vendor.example/pluraleyes/vegas/help.html");
        }

        private void undriftButton_Click(object sender, EventArgs e)
        {

        }


        /// <summary>
        /// Handles F1; setting Handled stops the help request from being processed further.
        /// </summary>
        private void myHelpRequestedHandler(object sender, HelpEventArgs hlpevent)
        {
            Process.Start("http://www.av-tools-vendor.example/pluraleyes/vegas/help.html");
            hlpevent.Handled = true;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Equal minimum and maximum sizes with a single fixed border keep the dialog at one size.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            this.changeOptionsButton = new System.Windows.Forms.Button();
            this.syncButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            this.PluralEyesLogo = new System.Windows.Forms.Label();
            this.hline1 = new System.Windows.Forms.Label();
            this.optionsLabel1 = new System.Windows.Forms.Label();
            this.optionsLabel = new System.Windows.Forms.Label();
            this.versionLabel = new System.Windows.Forms.Label();
            this.helpPictureBox = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.helpPictureBox)).BeginInit();
            this.SuspendLayout();
            // 
            // changeOptionsButton
            // 
            this.changeOptionsButton.Location = new System.Drawing.Point(205, 88);
            this.changeOptionsButton.Name = "changeOptionsButton";
            this.changeOptionsButton.Size = new System.Drawing.Size(75, 23);
            this.changeOptionsButton.TabIndex = 4;
            this.changeOptionsButton.Text = "Change...";
            this.changeOptionsButton.UseVisualStyleBackColor = true;
            this.changeOptionsButton.Click += new System.EventHandler(this.changeOptionsButton_Click);
            // 
            // syncButton
            // 
            this.syncButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.syncButton.Location = new System.Drawing.Point(205, 19);
            this.syncButton.Name = "syncButton";
            this.syncButton.Size = new System.Drawing.Size(75, 23);
            this.syncButton.TabIndex = 1;
            this.syncButton.Text = "Sync";
            this.syncButton.UseVisualStyleBackColor = true;
            // 
            // cancelButton
            // 
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Location = new System.Drawing.Point(205, 48);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(75, 23);
            this.cancelButton.TabIndex = 3;
            this.cancelButton.Text = "Cancel";
            this.cancelButton.UseVisualStyleBackColor = true;
            // 
            // PluralEyesLogo
            // 
            this.PluralEyesLogo.Image = global::PluralEyesVegas9.Properties.Resources.pluraleyes_logo_small;
            this.PluralEyesLogo.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            this.PluralEyesLogo.Location = new System.Drawing.Point(13, 14);
            this.PluralEyesLogo.Margin = new System.Windows.Forms.Padding(0);
            this.PluralEyesLogo.Name = "PluralEyesLogo";
            this.PluralEyesLogo.Size = new System.Drawing.Size(116, 26);
            this.PluralEyesLogo.TabIndex = 0;
            // 
            // hline1
            // 
            this.hline1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.hline1.Location = new System.Drawing.Point(16, 83);
            this.hline1.Name = "hline1";
            this.hline1.Size = new System.Drawing.Size(264, 2);
            this.hline1.TabIndex = 5;
            // 
            // optionsLabel1
            // 
            this.optionsLabel1.AutoSize = true;
            this.optionsLabel1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.optionsLabel1.Location = new System.Drawing.Point(12, 90);
            this.optionsLabel1.Name = "optionsLabel1";
            this.optionsLabel1.Size = new System.Drawing.Size(50, 13);
            this.optionsLabel1.TabIndex = 6;
            this.optionsLabel1.Text = "Options";
            // 
            // optionsLabel
            // 
            this.optionsLabel.AutoSize = true;
            this.optionsLabel.Location = new System.Drawing.Point(13, 106);
            this.optionsLabel.Name = "optionsLabel";
            this.optionsLabel.Size = new System.Drawing.Size(32, 78);
            this.optionsLabel.TabIndex = 7;
            this.optionsLabel.Text = "line 1\r\nline 2\r\nline 3\r\nline 4\r\nline 5\r\nline 6";
            // 
            // versionLabel
            // 
            this.versionLabel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.versionLabel.Location = new System.Drawing.Point(149, 187);
            this.versionLabel.Name = "versionLabel";
            this.versionLabel.Size = new System.Drawing.Size(109, 18);
            this.versionLabel.TabIndex = 8;
            this.versionLabel.Text = "1.0.00 (build 0000)";
            this.versionLabel.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            // 
            // helpPictureBox
            // 
            this.helpPictureBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.helpPictureBox.Cursor = System.Windows.Forms.Cursors.Hand;
            this.helpPictureBox.Image = ((System.Drawing.Image)(resources.GetObject("helpPictureBox.Image")));
            this.helpPictureBox.Location = new System.Drawing.Point(264, 189);
            this.helpPictureBox.Name = "helpPictureBox";
            this.helpPictureBox.Size = new System.Drawing.Size(16, 16);
            this.helpPictureBox.TabIndex = 10;
            this.helpPictureBox.TabStop = false;
            this.helpPictureBox.Click += new System.EventHandler(this.helpPictureBox_Click);
            // 
            // MainForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cancelButton;
            this.ClientSize = new System.Drawing.Size(292, 227);
            this.Controls.Add(this.helpPictureBox);
            this.Controls.Add(this.versionLabel);
            this.Controls.Add(this.optionsLabel);
            this.Controls.Add(this.optionsLabel1);
            this.Controls.Add(this.hline1);
            this.Controls.Add(this.PluralEyesLogo);
            this.Controls.Add(this.cancelButton);
            this.Controls.Add(this.syncButton);
            this.Controls.Add(this.changeOptionsButton);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(298, 255);
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(298, 255);
            this.Name = "MainForm";
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Load += new System.EventHandler(this.MainForm_Load);
            ((System.ComponentModel.ISupportInitialize)(this.helpPictureBox)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
