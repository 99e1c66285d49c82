/*
 * Runs one window that loads an FCP XML export through the MGDFCPOM classes, lets the user pick a
 * sequence and sync it asynchronously, then writes the result beside the input and closes. The
 * first activation starts an update check, checks the license and queues loading of a file named
 * after /FCPXML on the command line. Sync reports arrive in ShowProgressAsync, which converts them
 * and posts them to ProgressUpdate on the UI thread. ProgressUpdate sets the shared flags
 * m_bSyncInProgress and m_bSynced, and ButtonsState turns them into enabled buttons. The process
 * exit code shows whether a save succeeded.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Threading;
using System.Runtime.InteropServices;
using System.Windows.Threading;
using PluralEyesPremiere;
using PluralEyesVegas9;
using System.Diagnostics;

namespace PluralEyesEdius
{
    public partial class Window1 : Window
    {
        /// <summary>
        /// Signature used to post converted progress data from ShowProgressAsync to ProgressUpdate
        /// through Dispatcher.BeginInvoke.
        /// </summary>
        private delegate void DelegateProgressUpdate(int nProgressValue, int nProgressStatus, string sMessage);

        /// <summary>
        /// Parsed document of the current file, null until FCPXMLFileLoad reads one; it is also
        /// used to request cancelling and to write the output.
        /// </summary>
        MGDFCPOM.MGXmeml m_Xmeml = null;
        /// <summary>
        /// Only the first project of the document is ever used.
        /// </summary>
        MGDFCPOM.MGProject m_Project = null;
        /// <summary>
        /// Held in a field as well as passed to SyncAsynchronous, so the delegate stays reachable
        /// for the garbage collector while the window lives and the sync may still call it.
        /// </summary>
        MGDFCPOM.MGprogressCallback m_progressCallback = null;

        /// <summary>
        /// Cleared at each sync start and set only by a successful Save; Window_Closed turns it
        /// into the process exit code.
        /// </summary>
        private bool hasBeenSynced = false;
        /// <summary>
        /// Kept index-aligned with cbSequence.Items, because SequencesAdd always adds to both
        /// together, so a combo box index can be used directly here.
        /// </summary>
        private List<MGDFCPOM.MGSequence> m_lSequences = new List<MGDFCPOM.MGSequence>();

        /// <summary>
        /// True from the start of a sync until an error, FINISHED or stage 3 report arrives;
        /// ButtonsState reads it.
        /// </summary>
        private bool m_bSyncInProgress = false;
        /// <summary>
        /// Set by stage 3 or FINISHED; a later Sync click reloads the file first, so a new run
        /// starts from the file on disk rather than the document changed by the previous run.
        /// </summary>
        private bool m_bSynced = false;
        /// <summary>
        /// Set when the license still fails after the expired-trial dialog; ButtonsState then keeps
        /// Browse, Sync and Cancel disabled.
        /// </summary>
        private bool m_bDemoExpire = false;
        private string m_sFileInput = string.Empty;
        /// <summary>
        /// Set by Cancel and cleared at sync start; while set, progress stages no longer overwrite
        /// the stage label, so "Cancelling..." stays visible.
        /// </summary>
        private bool m_bCanceled = false;
        /// <summary>
        /// OnActivated runs on every activation; this flag limits the startup checks to the first
        /// one.
        /// </summary>
        private bool m_bLicenseChecked = false;
        private bool m_bFcpXmlFileFromCommandLingArgsLoaded = false;
        public Window1()
        {
            InitializeComponent();
            // The bar is only shown while a sync runs.
            this.progressBar1.Visibility = Visibility.Hidden;
        }
        /// <summary>
        /// Appends text after a blank line and scrolls to the end; null or empty text is ignored,
        /// which lets ProgressUpdate pass a missing message without checking it.
        /// </summary>
        private void DisplayMessage(string sMsg)
        {
            if (!string.IsNullOrEmpty(sMsg))
            {
                this.textBoxError.Text += "\n\n" + sMsg;
                this.textBoxError.ScrollToEnd();
            }
        }

        private void LogMessage(string sMsg)
        {
            // The prefix marks entries from this window in the shared MGXmeml log.
            MGDFCPOM.MGXmeml.LogMessage("PEPPWin " + sMsg);
            
        }

        /// <summary>
        /// Writes three log entries: this assembly's version as Major.Minor.Revision (Build),
        /// runtime and OS details, then processor ids and computer system data from WMI. Any
        /// exception, such as a missing WMI property value, is swallowed, so logging cannot stop a
        /// load; FCPXMLFileLoad calls it after each successful read.
        /// </summary>
        public void EnvironmentLog()
        {
            try
            {
                String sMsgPEPPWinVersion = "PluralEyes for EDIUS: ";
                sMsgPEPPWinVersion += System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major.ToString();
                sMsgPEPPWinVersion += ".";
                sMsgPEPPWinVersion += System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor.ToString();
                sMsgPEPPWinVersion += ".";
                sMsgPEPPWinVersion += System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Revision.ToString();
                // The Build number shown in parentheses is the same value OnAppCastDownloaded
                // compares with the appcast version.
                sMsgPEPPWinVersion += " (" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build.ToString() + ")\n";

                LogMessage(sMsgPEPPWinVersion);

                string sEnvironmentInfo = String.Empty;
                sEnvironmentInfo += "\nCulture :" + System.Threading.Thread.CurrentThread.CurrentUICulture.ToString();
                sEnvironmentInfo += "\nApartmentState : " + System.Threading.Thread.CurrentThread.ApartmentState.ToString();
                sEnvironmentInfo += "\nContext ID : " + System.Threading.Thread.CurrentContext.ContextID.ToString();
                sEnvironmentInfo += "\nThread : " + System.Threading.Thread.CurrentThread.ExecutionContext.ToString();
                sEnvironmentInfo += "\nMain Module Filename: " + System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName;
                sEnvironmentInfo += "\nMain Module Name: " + System.Diagnostics.Process.GetCurrentProcess().MainModule.ModuleName;
                sEnvironmentInfo += "\nCurrent Directory: " + System.IO.Directory.GetCurrentDirectory();
                sEnvironmentInfo += "\nCommand Line: " + System.Environment.CommandLine;
                sEnvironmentInfo += "\nPlatform : " + System.Environment.OSVersion.Platform.ToString();
                sEnvironmentInfo += "\nServicePack : " + System.Environment.OSVersion.ServicePack.ToString();
                sEnvironmentInfo += "\nVersion : " + System.Environment.OSVersion.Version.ToString();
                sEnvironmentInfo += "\nVersion : " + System.Environment.OSVersion.VersionString;
                sEnvironmentInfo += "\nProcessor count : " + System.Environment.ProcessorCount.ToString();
                sEnvironmentInfo += "\nCLR version : " + System.Environment.Version.ToString();
                
                LogMessage(sEnvironmentInfo);

                string sMachineInfo = string.Empty;
                // Each processor instance is queried; only non-empty processor ids are added.
                System.Management.ManagementClass mc = new System.Management.ManagementClass("win32_processor");
                System.Management.ManagementObjectCollection mcInstances = mc.GetInstances();
                foreach (System.Management.ManagementObject mo in mcInstances)
                {
                    if (mo.Properties["processorID"].Value.ToString().Length > 0)
                    {
                        sMachineInfo += "\nCPUINFO: ";
                        sMachineInfo += mo.Properties["processorID"].Value.ToString();

                    }
                }
                // Manufacturer, model and system type are added only when not empty.
                System.Management.ManagementClass mc2 = new System.Management.ManagementClass("Win32_ComputerSystem");
                System.Management.ManagementObjectCollection mcInstances2 = mc2.GetInstances();
                foreach (System.Management.ManagementObject mo2 in mcInstances2)
                {
                    string manufacturer = mo2.Properties["Manufacturer"].Value.ToString();
                    if (manufacturer != "")
                    {
                        sMachineInfo += "\nmanufacturer: " + manufacturer;
                    }

                    string model = mo2.Properties["Model"].Value.ToString();
                    if (model != "")
                    {
                        sMachineInfo += "\nModel: " + model;
                    }

                    string systemType = mo2.Properties["SystemType"].Value.ToString();
                    if (systemType != "")
                    {
                        sMachineInfo += "\nSystemType: " + systemType;
                    }

                }

                LogMessage(sMachineInfo);
            }
            catch
            {
            }
        }

        /// <summary>
        /// The flag is set before the try, so a check that throws is not run again on the next
        /// activation.
        /// </summary>
        protected override void OnActivated(EventArgs e)
        {            
            base.OnActivated(e);

            if (m_bLicenseChecked)
                return;

            m_bLicenseChecked = true;
            try
            {
                // Check for updates to the plugin
                AppCastCheck();

                // May show a modal trial dialog and set m_bDemoExpire, which the ButtonsState call
                // below then applies.
                LicenseKeyCheck();

                // Only queues the command-line load; it runs after this handler returns.
                RunLoadFcpXmlFileFromCommandLingArgs();
          
            }
            catch (Exception ex)
            {
                labelStage.Content = "Error checking license";
                DisplayMessage(ex.Message);
            }        
            // Focus goes to Browse when it is usable, otherwise to Done, for example after the
            // demo has expired.
            ButtonsState();
            if (btnBrowseFile.IsEnabled)
            {
                btnBrowseFile.Focus();
            }
            else
            {
                btnDone.Focus();
            }
        }

        private void RunLoadFcpXmlFileFromCommandLingArgs()
        {
            // Shown at once; the load itself is queued at background priority, so the window can
            // render before the file is read.
            textBoxError.Text += " \n\nLoading ...";
            
            this.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background,
                    (Action)(() =>
             {

                 // Guarded by its own flag so the command-line file is loaded at most once.
                 if (!m_bFcpXmlFileFromCommandLingArgsLoaded)
                 {
                     m_bFcpXmlFileFromCommandLingArgsLoaded = true;
                     LoadFcpXmlFileFromCommandLingArgs();
                 }

             }));            
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
               
         }

        /// <summary>
        /// Treats the argument after any argument containing "/FCPXML" (case-sensitive, anywhere in
        /// the text) as a file path and loads it if it exists; paths that do not exist are skipped
        /// silently. With several matches each is loaded in turn, so the last one stays loaded.
        /// </summary>
        private void LoadFcpXmlFileFromCommandLingArgs()
        {
            string[] args = System.Environment.GetCommandLineArgs();
            for (int n = 0; n < args.Length; n++)
            {
                
                string sArg = args[n];
                if (sArg.Contains("/FCPXML") && n + 1 < args.Length)
                {
                    string sFcpXmlFile = args[n + 1];
                    if (System.IO.File.Exists(sFcpXmlFile))
                    {
                        loadFcpXmlFile(sFcpXmlFile);
                    }
                }
            }
        }
        /// <summary>
        /// Offers only .xml files; closing the dialog without a choice leaves the current state
        /// untouched.
        /// </summary>
        private void btnBrowseFile_Click(object sender, RoutedEventArgs e)
        {
            LogMessage("Browse Button Clicked\n");
            
            Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog();
            dlg.Filter = "Supported Types (*.xml)|*.xml";
            bool? result = dlg.ShowDialog();
            if (result == true && result.HasValue)
            {
                loadFcpXmlFile(dlg.FileName);
            }
        }

        /// <summary>
        /// Resets all per-file state before reading, so if the read fails no old sequences remain
        /// and ButtonsState disables Sync.
        /// </summary>
        private void loadFcpXmlFile(string fcpXmlFile)
        {
            labelProject.Text = "";
            cbSequence.Items.Clear();

            m_lSequences.Clear();
            m_Xmeml = null;
            m_Project = null;
            labelStage.Content = "";
            progressBar1.Value = 0;
            progressBar1.Visibility = Visibility.Hidden;
            m_bSynced = false;
            m_bSyncInProgress = false;
            DisplayMessage("");
            m_sFileInput = fcpXmlFile;
            tbFileSelection.Text = m_sFileInput;
            FCPXMLFileLoad(m_sFileInput);
            // Overrides the index chosen inside FCPXMLFileLoad, so a newly loaded file always
            // starts at its first sequence.
            cbSequence.SelectedIndex = 0;
            ButtonsState();
        }
        /// <summary>
        /// Reads the file, takes the first project and fills the sequence list from its top-level
        /// sequences, then from every bin depth first. Any exception from reading or walking the
        /// project is shown and sets the stage to "Error"; sequences added before the failure
        /// remain in the list.
        /// </summary>
        void FCPXMLFileLoad(String sInFileName)
        {
            try
            {
                labelStage.Content = "Opening...";
                m_Xmeml = MGDFCPOM.MGXmeml.Read(sInFileName);
                // Logged only after the read succeeds, once per load.
                EnvironmentLog();
                MGDFCPOM.MGProjects Projects = m_Xmeml.Projects();
                if(0<Projects.Size())
                {
                    m_Project = Projects.Project(0);

                    labelProject.Text = m_Project.Name();
                    // Keeps the current choice across a reload, as in btnSync_Click after a
                    // finished sync, clamped to the new last item; for example index 3 with 2
                    // sequences found becomes 1.
                    int oldSelectedIndex = cbSequence.SelectedIndex;
                    cbSequence.Items.Clear();
                    m_lSequences.Clear();
                    MGDFCPOM.MGSequences Sequences = m_Project.Sequences();
                    SequencesAdd(Sequences);

                
                    MGDFCPOM.MGBins Bins = m_Project.Bins();
                    BinsAdd(Bins);
                    
                    cbSequence.SelectedIndex = Math.Min(oldSelectedIndex, cbSequence.Items.Count - 1);
                    // Focus goes to the combo box only when there is a real choice, otherwise
                    // straight to Sync.
                    if (1 < cbSequence.Items.Count)
                    {
                        cbSequence.Focus();
                    }
                    else
                    {
                        btnSync.Focus();
                    }
                }
                else
                {
                    DisplayMessage("The selected file does not contain a project.");
                }
                // Also reached when there is no project, so the stage still reads "Open".
                labelStage.Content = "Open";
                DisplayMessage("File: '" + sInFileName + "' loaded.");
            }
            catch (Exception e)
            {
                DisplayMessage(e.Message);
                labelStage.Content = "Error";
            }
        }
        /// <summary>
        /// Sequences whose Path() throws or returns null are left out of both lists, which keeps
        /// cbSequence and m_lSequences aligned by index; equal paths are not merged.
        /// </summary>
        void SequencesAdd(MGDFCPOM.MGSequences Sequences)
        {
            for (int i = 0; i < Sequences.Size(); ++i)
            {
                MGDFCPOM.MGSequence Sequence = Sequences.Sequence(i);
                string sPath = null;
                try
                {
                    sPath = Sequence.Path();
                    
                }
                catch (Exception)
                {

                }
                if (sPath != null)
                {
                    cbSequence.Items.Add(sPath);
                    m_lSequences.Add(Sequence);
                }
            }

        }

        /// <summary>
        /// Together with BinAdd this recurses through nested bins: each bin adds its own sequences,
        /// then those of its sub-bins, so bin A's sequences and A's sub-bins come before bin B.
        /// </summary>
        void BinsAdd(MGDFCPOM.MGBins Bins)
        {
            for (int i = 0; i < Bins.Size(); ++i)
            {
                MGDFCPOM.MGBin Bin = Bins.Bin(i);
                BinAdd(Bin);
            }
        }
        void BinAdd(MGDFCPOM.MGBin Bin)
        {
            MGDFCPOM.MGSequences Sequences = Bin.Sequences();
            SequencesAdd(Sequences);

            MGDFCPOM.MGBins Bins = Bin.Bins();
            BinsAdd(Bins); 

        }
        /// <summary>
        /// Saves user settings before closing; closing raises Window_Closed, which ends the
        /// process.
        /// </summary>
        private void btnDone_Click(object sender, RoutedEventArgs e)
        {
            LogMessage("Done Button Clicked\n");

            PluralEyesEdius.Properties.Settings.Default.Save();
            Close();
        }

        /// <summary>
        /// Starts an asynchronous sync of the selected sequence with the option boxes as 0/1 flags;
        /// the call returns before the sync ends and results come back through ShowProgressAsync.
        /// </summary>
        private void btnSync_Click(object sender, RoutedEventArgs e)
        {
            LogMessage("Sync Button Clicked\n");
            this.m_bCanceled = false;
            hasBeenSynced = false;
            // After a completed run the file is reloaded; FCPXMLFileLoad keeps the selected index,
            // so the same sequence is synced again.
            if (m_bSynced)
            {
                FCPXMLFileLoad(m_sFileInput);
            }
            int index = cbSequence.SelectedIndex;
            // Safe to index because Sync is enabled only when m_lSequences has entries and the two
            // lists share indexes.
            MGDFCPOM.MGSequence Sequence = m_lSequences[index];

            // Comparing the nullable IsChecked with true maps both unchecked and indeterminate to
            // 0.
            int nChronologicalOrder = Convert.ToInt32(cbChronological.IsChecked == true);
            int nLevel = Convert.ToInt32(cbLevelAudio.IsChecked == true);
            int nMediaMarkers = Convert.ToInt32(cbUseMarkers.IsChecked == true);
            int nHardMode = Convert.ToInt32(cbTryReallyHard.IsChecked == true);
            int nReplaceToBeSynced = Convert.ToInt32(cbReplaceAudio.IsChecked == true);
            int nDebugLevel = 0;

            this.progressBar1.Value = 0;
            this.progressBar1.Visibility = System.Windows.Visibility.Visible;
            this.labelStage.Content = "Begin...";
            this.btnCancel.IsEnabled = true;
            // Clears any cancel request left over from an earlier run before starting.
            m_Xmeml.HydraCancel(false);

            m_progressCallback = ShowProgressAsync;
            try
            {
                m_bSyncInProgress = true;
                m_bSynced = false;
                ButtonsState();
                Sequence.SyncAsynchronous(nChronologicalOrder, nLevel, nMediaMarkers, nHardMode, nReplaceToBeSynced, nDebugLevel, m_progressCallback, false);

            }
            catch (Exception e1)
            {
                m_bSyncInProgress = false;
                m_bSynced = false;
                ButtonsState();
                DisplayMessage(e1.Message);
                this.labelStage.Content = "Error";

            }
        }

        /// <summary>
        /// Once the demo has expired, Browse, Sync and Cancel stay disabled for the rest of the
        /// session. Otherwise Cancel is enabled only during a sync, the sequence can be chosen only
        /// outside one, and Sync also needs a loaded file with a sequence.
        /// </summary>
        private void ButtonsState()
        {
            if (m_bDemoExpire)
            {
                btnBrowseFile.IsEnabled = false;
                btnCancel.IsEnabled = false;
                btnBrowseFile.IsEnabled = false;
                btnSync.IsEnabled = false;
            }
            else
            {

                btnCancel.IsEnabled = m_bSyncInProgress;
                btnBrowseFile.IsEnabled = !m_bSyncInProgress;
                btnSync.IsEnabled = !m_bSyncInProgress;
                cbSequence.IsEnabled = !m_bSyncInProgress;
                // Applied after the in-progress rules, so it overrides them: without a document or
                // a sequence Sync stays disabled.
                if (null == m_Xmeml || 0 == m_lSequences.Count)
                {
                    btnSync.IsEnabled = false;
                }
            }
        }

        /// <summary>
        /// Sync callback: it does no UI work itself, only converts its arguments, posts them to the
        /// dispatcher and returns 0.
        /// </summary>
        private int ShowProgressAsync(float fProgress, int nStatus, IntPtr szMsg)
        {
            string sMessage = null;
            if (IntPtr.Zero != szMsg)
            {
                // The null-terminated text is measured in bytes; that many raw bytes are then
                // copied and decoded as UTF-8.
                int nLength = 0;
                while (0 != Marshal.ReadByte(szMsg, nLength)) nLength++;
                // A message of zero length leaves sMessage null, which DisplayMessage then
                // ignores.
                if (nLength != 0)
                {
                    byte[] data = new byte[nLength];
                    Marshal.Copy(szMsg, data, 0, nLength);
                    sMessage = System.Text.Encoding.UTF8.GetString(data);
                }
            }
            // A negative fProgress leaves nPercent at -1, which ProgressUpdate takes as "keep the bar
            // where it is".
            int nPercent = -1;
            if (0 <= fProgress)
            {
                // fProgress is a fraction, rounded to a whole percent and clamped to 0..100; for
                // example, 0.456 gives floor(45.6 + 0.5) = 46.
                nPercent = (int)(Math.Floor((fProgress * 100.0) + 0.5));
                if (100 < nPercent)
                {
                    nPercent = 100;
                }
                if (nPercent < 0)
                {
                    nPercent = 0;
                }
            }

            // BeginInvoke does not wait for the UI thread; posted updates run later in the order
            // they were posted.
            this.Dispatcher.BeginInvoke(
                                         new DelegateProgressUpdate(ProgressUpdate), nPercent, nStatus, sMessage);
            return 0;
        }

        /// <summary>
        /// Runs on the UI thread. The phase is taken with the mask 0x0fff0000 and the code or stage
        /// with 0x000fffff; phases other than the five handled only move the bar and show the
        /// message.
        /// </summary>
        private void ProgressUpdate(int nProgressValue, int nProgressStatus, string sMessage)
        {

            // A negative value keeps the bar where it is.
            if (0 <= nProgressValue)
                this.progressBar1.Value = nProgressValue;

            DisplayMessage(sMessage);
            int nPhase = (nProgressStatus & 0x0fff0000);
            switch (nPhase)
            {
                // A CANCELED code means the requested cancel has taken effect; every other code
                // shows "Error". Either way the run ends as not synced.
                case ((int)Constant.PPMSG_PHASE.PPMSG_PHASE_ERROR):
                    {
                        int errorCode = (nProgressStatus & 0x000fffff);
                        if (errorCode == (int)Constant.PPMSG_ERROR.PPMSG_ERROR_CANCELED)
                        {
                            this.labelStage.Content = "Cancelled";
                        }
                        else
                        {
                            this.labelStage.Content = "Error";
                        }
                        this.progressBar1.Visibility = System.Windows.Visibility.Hidden;
                        m_bSyncInProgress = false;
                        m_bSynced = false;
                        ButtonsState();
                        break;
                    }
                // Appends " Synced" to the selected sequence's name, writes the output through
                // Save, then closes through btnDone_Click. The window closes whether or not Save
                // wrote the file, and in that case Window_Closed exits with -1.
                case (int)Constant.PPMSG_PHASE.PPMSG_PHASE_FINISHED:
                    {

                        this.labelStage.Content = "Finished";
                        this.progressBar1.Visibility = System.Windows.Visibility.Hidden;
                        m_bSyncInProgress = false;
                        m_bSynced = true;
                        ButtonsState();
                        btnBrowseFile.Focus();
                        // The combo box is disabled during a sync, so this is still the sequence
                        // that was synced.
                        int index = cbSequence.SelectedIndex;
                        MGDFCPOM.MGSequence Sequence = m_lSequences[index];
                        string oldName = Sequence.Name();
                        Sequence.Name(oldName + " Synced");
                        this.Save();
                        if(m_bSynced)
                        {
                            btnDone_Click(this, null);
                        }
                        break;
                    }
                // Handled like a general error, without the cancel distinction.
                case ((int)Constant.PPMSG_PHASE.PPMSG_PHASE_ERROR2):
                    {
                        this.labelStage.Content = "Error";
                        this.progressBar1.Visibility = System.Windows.Visibility.Hidden;
                        m_bSyncInProgress = false;
                        m_bSynced = false;
                        ButtonsState();
                        break;
                    }
                // Only stages 1 to 3 change anything; other stage numbers are ignored.
                case ((int)Constant.PPMSG_PHASE.PPMSG_PHASE_PROGRESS):
                    {
                        int nStage = (nProgressStatus & 0x000fffff);
                        switch (nStage)
                        {
                            case 1:
                                if (!m_bCanceled)
                                    this.labelStage.Content = "Analyzing...";
                                break;
                            case 2:
                                if (!m_bCanceled)
                                    this.labelStage.Content = "Leveling Audio...";
                                break;
                            // Stage 3 already marks the run as synced and ends Cancel, before the
                            // FINISHED phase arrives; Browse, Sync and the sequence choice stay
                            // disabled until then.
                            case 3:
                                if (!m_bCanceled)
                                    this.labelStage.Content = "Processing...";
                                m_bSyncInProgress = false;
                                m_bSynced = true;
                                ButtonsState();
                                btnBrowseFile.IsEnabled = false;
                                btnSync.IsEnabled = false;
                                cbSequence.IsEnabled = false;
                                break;
                        }
                        break;
                    }
                // Audio reports only change the label, and only while no cancel has been
                // requested.
                case ((int)Constant.PPMSG_PHASE.PPMSG_PHASE_AUDIO):
                    {
                        if (!m_bCanceled)
                            this.labelStage.Content = "Audio Processing...";
                        break;
                    }
            }
        }

        /// <summary>
        /// Opens the help page through Utils.Web.ShowWebPage.
        /// </summary>
        private void btnHelp_Click(object sender, RoutedEventArgs e)
        {
            LogMessage("Help Button Clicked\n");
            Utils.Web.ShowWebPage("http://www.vendor.example/help/edius", "howto_pluraleyes_edius.html");
        }
        
        /// <summary>
        /// Only requests the cancel; the end of the run arrives later through ProgressUpdate, where
        /// the CANCELED code resets the flags and buttons. m_bCanceled is set first so stage
        /// reports no longer overwrite the label.
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            LogMessage("Cancel Button Clicked\n");

            try
            {
                m_bCanceled = true;
                m_Xmeml.HydraCancel(true);
                this.labelStage.Content = "Cancelling...";
            }
            catch (Exception)
            {
                this.labelStage.Content = "Error unable to cancel the operation";
            }
        }

        /// <summary>
        /// The About box is modal and owned by this window.
        /// </summary>
        private void buttonAbout_Click(object sender, RoutedEventArgs e)
        {
            LogMessage("About Button Clicked\n");
            Window2 AboutBox = new Window2();
            AboutBox.Owner = this;
            AboutBox.ShowDialog();
        }

        /// <summary>
        /// Writes the whole document next to the input as name_synced.xml, so shoot.xml becomes
        /// shoot_synced.xml in the same folder. If that file exists, Yes overwrites it and No asks
        /// for another path. CleanDelete is called on the document before Write.
        /// </summary>
        void Save()
        {
            String sOutFileName = System.IO.Path.GetDirectoryName(m_sFileInput) + @"\" + System.IO.Path.GetFileNameWithoutExtension(m_sFileInput) + "_synced.xml";

            if (System.IO.File.Exists(sOutFileName))
            {
                String sMessage = "Default output file " + sOutFileName + " exists. Do you want to overwrite it?";
                String sCaption = "PluralEyes 1.0 for EDIUS";
                MessageBoxResult result = MessageBox.Show(sMessage, sCaption, MessageBoxButton.YesNo);
                if (result == MessageBoxResult.No)
                {
                    Microsoft.Win32.SaveFileDialog saveDialog = new Microsoft.Win32.SaveFileDialog();
                    saveDialog.Filter = "FCP export file (.xml)|*.xml";
                    Nullable<bool> dlgResult = saveDialog.ShowDialog();
                    // Cancelling the save dialog returns without writing, so hasBeenSynced stays
                    // false.
                    if (dlgResult == false && dlgResult.HasValue) return;
                    sOutFileName = saveDialog.FileName;
                }
            }
            try
            {
                m_Xmeml.CleanDelete();
                m_Xmeml.Write(sOutFileName);
                labelStage.Content = "File saved";
                DisplayMessage("Output file name: '" + sOutFileName + "'");
                // Only a successful write sets this, which makes the exit code 0 in Window_Closed.
                hasBeenSynced = true;

            }
            catch (Exception e)
            {
                labelStage.Content = "Error file not saved";
                DisplayMessage(e.Message);
            }
        }
        /// <summary>
        /// With 0 nothing is shown. For -1 the trial dialog is shown with Continue available and
        /// the key is checked again. For -2 Continue is disabled, and if the recheck after the
        /// dialog still fails, m_bDemoExpire disables the buttons. Other nonzero codes are ignored.
        /// </summary>
        private void LicenseKeyCheck()
        {

            try
            {
                bool bIsPremiere = true;

                bool bMac = false;
                string sMessageIn;
                int iError = MGDFCPOM.MGXmeml.CheckLicenseKey(out sMessageIn);
                if (0 != iError)
                {
                    if (-1 == iError)
                    {

                        DisplayMessage(sMessageIn);
                        TrialManagerForm dlg = new TrialManagerForm(sMessageIn, bIsPremiere, bMac);
                        dlg.ShowDialog();
                        iError = MGDFCPOM.MGXmeml.CheckLicenseKey(out sMessageIn);
                    }
                    else if (-2 == iError)
                    {
                        DisplayMessage(sMessageIn);
                        TrialManagerForm dlg = new TrialManagerForm(sMessageIn, bIsPremiere, bMac);
                        dlg.disableContinue();
                        dlg.ShowDialog();
                        iError = MGDFCPOM.MGXmeml.CheckLicenseKey(out sMessageIn);
                        if (0 != iError)
                        {
                            m_bDemoExpire = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogMessage("PluralEyes EDIUS: Error checking for license\n");
                labelStage.Content = "Error checking license";
                DisplayMessage(ex.Message);
            }


        }
        /// <summary>
        /// Starts the appcast download without waiting; WebClient raises the completion in the
        /// caller's synchronization context, so OnAppCastDownloaded runs on the UI thread and can
        /// open a form. Only errors raised while starting are caught here.
        /// </summary>
        private void AppCastCheck()
        {
            try
            {
                System.Net.WebClient client = new System.Net.WebClient();
                System.Uri url = new Uri("https://www.vendor.example/pluraleyes/edius/EdiusAppcast.xml");



                // Specify the function to receive the page content when the download is complete.
                client.DownloadStringCompleted += new System.Net.DownloadStringCompletedEventHandler(OnAppCastDownloaded);

                // Start the download.
                client.DownloadStringAsync(url);
                LogMessage("PluralEyes EDIUS: Checking for updates: start\n");

            }
            catch (Exception ex)
            {
                LogMessage("PluralEyes EDIUS: Error checking for updates\n");
                labelStage.Content = "Error checking for update";
                DisplayMessage(ex.Message);
            }
        }
        /// <summary>
        /// Compares the integer in the first enclosure's appcast:version attribute with this
        /// assembly's Build number and shows the release notes for a newer one; for example 120
        /// against build 115 opens the form, 115 or lower does nothing. A missing element or a
        /// non-numeric version throws and is only logged.
        /// </summary>
        private void OnAppCastDownloaded(object sender, System.Net.DownloadStringCompletedEventArgs args)
        {
            // Check that the operation was not cancelled or that an error did not occur.
            if (args.Cancelled)
            {
                return;
            }

            if (args.Error != null)
            {
                // Error occurred downloading page.
                LogMessage("PluralEyes EDIUS: Check for updates error: " + args.Error.ToString());
                return;
            }

            try
            {
                // Extract the release notes URL and the release version.
                System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
                // No resolver, so external DTDs or entities referenced by the feed are not fetched
                // while parsing.
                doc.XmlResolver = null;

                doc.LoadXml(args.Result);
                System.Xml.XmlElement  pEnclosure = (System.Xml.XmlElement)doc.SelectSingleNode(".//enclosure");
                // GetAttribute matches the qualified name as written, so the feed has to use the
                // appcast prefix.
                string sVersion = pEnclosure.GetAttribute("appcast:version");


                LogMessage("PluralEyes EDIUS: AppCast version: " + pEnclosure.GetAttribute("appcast:version") + "\n");

                // Compare the release version in the AppCast with the app's own release version.
                int nVersion = System.Convert.ToInt32(sVersion);
                if (nVersion > System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build)
                {
                    System.Xml.XmlElement pReleaseNotes = (System.Xml.XmlElement)doc.SelectSingleNode(".//releaseNotesLink");
                    string url = pReleaseNotes.InnerText;
                    ReleaseNotesForm releaseNotesForm = new ReleaseNotesForm(url);
                    releaseNotesForm.Show();
                }

            }
            catch (Exception ex)
            {

                LogMessage("*****************\n");
                LogMessage("* PluralEyes EDIUS: AppCast Error *\n");
                LogMessage(ex.ToString() + "\n");
                LogMessage("*****************\n");
            }
            finally
            {
                // Logged after success or a caught error; the earlier returns for a cancelled or
                // failed download skip it.
                LogMessage("PluralEyes EDIUS: Checking for updates: finish\n");
            }
        }

        /// <summary>
        /// Ends the whole process on close: exit code 0 if a save succeeded since the last sync
        /// start, otherwise -1, so closing with Done before any sync gives -1.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            if (hasBeenSynced)
            {
                Environment.Exit(0);
            }
            else
            {
                Environment.Exit(-1);
            }
        }
    }
}
