/*
 * Runs the Hydra2Main sync call on a BackgroundWorker while showing a progress bar and a stage
 * title. When the form first shows, DoWork encodes the text inputs as UTF-8 and passes them to
 * Hydra2Main along with SetProgress as its callback. SetProgress rounds and clamps the fraction,
 * records the stage, reports only changed percentages, and returns 1 once Cancel has been clicked.
 * ProgressChanged moves the bar and retitles the form when the stage changes. RunWorkerCompleted
 * turns the result code into a DialogResult and writes any failure text into the shared error
 * buffer.
 */
namespace PluralEyesVegas9
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Text;
    using System.Windows.Forms;
    using System.Resources;
    using System.Runtime.InteropServices;

    using System.Collections.Generic;

    using Sony.Vegas;

    public class SyncProgressForm : Form
    {
        protected string _audioFileName;
        protected string _baseName;

        protected bool _bNoneSelected;

        protected bool _cancelled;

        protected bool _chronologyfixups;

        protected bool _error;

        protected static float _current;

        protected string _defaultBasePath;

        protected Guid _idGuid;

        protected byte[] _lastErrorMessage;

        protected string _logFilePath;

        protected int _countAudioSelected;

        protected bool _overlaps;

        protected SyncEventsModule _parent;

        /// <summary>
        /// Made once in the constructor and held for the form's lifetime; this is the callback
        /// instance handed to Hydra2Main.
        /// </summary>
        private readonly ProgressDelegate _progressCallback;

        protected Timecode _renderLength;

        protected Timecode _renderStart;

        protected byte[] _resultsFromHydra;

        private readonly string _resultsToString;

        protected List<TrackEvent> _selectedEvents;

        protected string _statusText;

        protected SyncProgressForm _syncProgressForm;

        protected BackgroundWorker _worker;

        /// <summary>
        /// Stage codes that SetProgress reads through its stage pointer and ProgressChanged maps to
        /// titles.
        /// </summary>
        private const int PT_ANALYZING   = 1;
        private const int PT_LEVELING    = 2;
        private const int PT_FINISHED    = 3;

        private IContainer components;
        private ProgressBar progressBar1;
        private Button cancelSyncButton;
        private BackgroundWorker backgroundWorker1;

        public SyncProgressForm(string resultsToString, byte[] resultsFromHydra, string logFilePath, byte[] lastErrorMessage)
        {
            this.InitializeComponent();

            this._progressCallback = new ProgressDelegate(SetProgress);

            this._resultsToString = resultsToString;
            this._resultsFromHydra = resultsFromHydra;
            this._logFilePath = logFilePath;
            this._lastErrorMessage = lastErrorMessage;

            this._cancelled = false;
            this._error = false;

            // Starting the previous stage at -1 makes the first reported stage always update the
            // title. Starting both percentages at 0 means a 0% report is not sent again.
            _progressTitleCurrent = _progressTitlePrevious = -1;
            _progressCurrent = _progressPrevious = 0;
            _statusText = "";
        }

        /// <summary>
        /// Sets the window title; a call from another thread is re-sent through Invoke to the
        /// thread that owns the form.
        /// </summary>
        public void DoUpdateUILabel(string theText)
        {
            if (this.IsDisposed)
                return;

            // InvokeRequired required compares the thread ID of the
            // calling thread to the thread ID of the creating thread.
            // If these threads are different, it returns true.
            if (this.InvokeRequired)
            {
                DoUpdateFormText method = new DoUpdateFormText(this.DoUpdateUILabel);
                Invoke(method, new object[] { theText });
            }
            else
            {
                this.Text = theText;
            }
       }

        protected int _progressTitleCurrent { get; set; }

        protected int _progressTitlePrevious { get; set; }

        protected int _progressCurrent { get; set; }

        protected int _progressPrevious { get; set; }

        protected int _hydra2Status { get; set; }

        /// <summary>
        /// Only sets a flag; the running call learns of it through the return value of its next
        /// progress callback.
        /// </summary>
        private void cancelSyncButton_Click(object sender, EventArgs e)
        {
            this._cancelled = true;
        }

        /// <summary>
        /// Progress callback given to Hydra2Main. It needs _worker, which DoWork sets before the
        /// call starts. Returns 1 to ask for cancellation and 0 to continue; it returns 0 once the
        /// form is disposed.
        /// </summary>
        private unsafe int SetProgress(float fraction, IntPtr stage)
        {
            if (this.IsDisposed)
                return 0;

            // Stage is read as a 32-bit int at the address the caller passes in.
            _progressTitleCurrent = Marshal.ReadInt32(stage);

            // Rounds to the nearest percent: 0.456 gives floor(45.6 + 0.5) = 46. Values outside
            // 0..1 are clamped, so 1.2 becomes 100 and -0.1 becomes 0.
            int integerProgress = (int)Math.Floor((fraction * 100.0) + 0.5);
            if (integerProgress > 100)
            {
                integerProgress = 100;
            }

            if (integerProgress < 0)
            {
                integerProgress = 0;
            }
            _progressCurrent = integerProgress;

            // Only a change is reported, so repeated calls at the same percentage do not flood
            // ProgressChanged.
            if (_progressCurrent != _progressPrevious)
            {
                _progressPrevious = _progressCurrent;
                this._worker.ReportProgress(this._progressCurrent);
            }
            return this._cancelled ? 1 : 0;
        }

        public delegate void DoUpdateFormText(string theText);

        /// <summary>
        /// The work starts only after the form is visible, so progress has a bar to update.
        /// </summary>
        private void SyncProgressForm_Shown(object sender, EventArgs e)
        {
            backgroundWorker1.RunWorkerAsync(0);
        }

        /// <summary>
        /// Keeps the worker for SetProgress before the long call begins. An exception thrown here
        /// reaches RunWorkerCompleted as e.Error.
        /// </summary>
        private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {
            // Assign the result of the computation
            // to the Result property of the DoWorkEventArgs
            // object. This is will be available to the 
            // RunWorkerCompleted eventhandler.
            _worker = sender as BackgroundWorker;

            byte[] resultsToBytes = System.Text.Encoding.UTF8.GetBytes(_resultsToString);
            byte[] logToBytes = System.Text.Encoding.UTF8.GetBytes(_logFilePath);

            // The int result code is boxed into e.Result and unboxed in RunWorkerCompleted.
            e.Result = NativeMethods.Hydra2Main(resultsToBytes, _resultsFromHydra, logToBytes, _progressCallback, IntPtr.Zero, _lastErrorMessage);
        }

        /// <summary>
        /// Runs for each reported percentage. The title changes only when the stage differs from
        /// the last one shown.
        /// </summary>
        private void backgroundWorker1_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            if (this.IsDisposed)
                return;

            SetControlPropertyValue(this.progressBar1, "value", e.ProgressPercentage);

            if (_progressTitleCurrent != _progressTitlePrevious)
            {
                _progressTitlePrevious = _progressTitleCurrent;

                bool bShowTitle = true;

                // An unknown stage code leaves _statusText as it was, and the last title is set
                // again. Finished updates the text but not the title.
                switch (_progressTitleCurrent)
                {
                    case PT_ANALYZING:
                        _statusText = "Analyzing...";
                        break;
                    case PT_LEVELING:
                        _statusText = "Leveling Audio...";
                        break;
                    case PT_FINISHED:
                        _statusText = "Finished";
                        bShowTitle = false;
                        break;
                }

                if (bShowTitle)
                {
                    DoUpdateUILabel(_statusText);
                }

            }

        }

        /// <summary>
        /// Decides how the dialog closes. An exception or an error code gives Abort with the
        /// message in the error buffer; otherwise the result is Cancel or OK.
        /// </summary>
        private void backgroundWorker1_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (this.IsDisposed)
                return;

            // First, handle the case where an exception was thrown.
            if (e.Error != null)
            {
                SetLastErrorMessage(e.Error.Message);
                DialogResult = DialogResult.Abort;
            }
            else
            {
                if (e.Cancelled == true)
                {
                    DialogResult = DialogResult.Cancel;
                }
                else
                {
                    string theMessage = "";
                    this._error = false;
                    // Codes 3, 4 and 5 set their flags but leave _error false, so they close with
                    // OK; only codes 1 and 2 and unlisted codes close with Abort.
                    switch ((int)e.Result)
                    {
                        case 0: // success
                            break;
                        case 1: // exit with error message
                            this._error = true;
                            // The buffer's unused tail is NUL bytes, which are trimmed off the
                            // decoded text.
                            theMessage = Encoding.UTF8.GetString(this._lastErrorMessage).TrimEnd("\0".ToCharArray());
                            break;
                        case 2: // no clips
                            this._error = true;
                            theMessage = "No clips were found to sync";
                            break;
                        case 3: // canceled
                            this._cancelled = true;
                            break;
                        case 4: // overlaps
                            this._overlaps = true;
                            theMessage = "Overlapping clips were found and treated as unsynced";
                            break;
                        case 5: // chronology violation
                            this._chronologyfixups = true;
                            theMessage = "Some clips would have been out of order and were treated as unsynced";
                            break;
                        default:
                            this._error = true;
                            theMessage = "An unexpected error occurred in hydra2";
                            break;
                    }
                    if (this._error)
                    {
                        SetLastErrorMessage(theMessage);
                        DialogResult = DialogResult.Abort;
                    }
                    else
                    {
                        DialogResult  = DialogResult.OK;
                    }
                }
            }
        }

        /// <summary>
        /// Puts the message into the error buffer as UTF-8 with its terminating NUL, cut to fit.
        /// </summary>
        private void SetLastErrorMessage(string message)
        {
            byte[] messageBytes = Encoding.UTF8.GetBytes(message);
            // One byte is kept for the terminator. Example: an 8-byte buffer and a 10-byte message
            // copy 7 bytes, and byte 7 becomes 0.
            int length = Math.Min(messageBytes.Length, _lastErrorMessage.Length - 1);
            Buffer.BlockCopy(messageBytes, 0, _lastErrorMessage, 0, length);
            _lastErrorMessage[length] = 0;
        }

        //This delegate enables asynchronous calls for setting
        //the properties on a control.
        private delegate void SetControlValueCallback(Control  oControl, string propName, object propValue);

        /// <summary>
        /// Sets a property named at run time through reflection, switching to the control's thread
        /// first when needed.
        /// </summary>
        private void SetControlPropertyValue(Control oControl, string propName, object propValue)
        {
            if (this.IsDisposed)
                return;

            // InvokeRequired required compares the thread ID of the
            // calling thread to the thread ID of the creating thread.
            // If these threads are different, it returns true.  
             if (oControl.InvokeRequired)
            {
                SetControlValueCallback d = new SetControlValueCallback(SetControlPropertyValue);
                oControl.Invoke(d, new object[] { oControl, propName, propValue });
            }
            else
            {
                // It's on the same thread, no need for Invoke
                Type t = oControl.GetType();
                System.Reflection.PropertyInfo[] props = t.GetProperties();
                foreach (System.Reflection.PropertyInfo p in props)
                {
                    // Names compare case-insensitively, so "value" matches ProgressBar.Value; each
                    // matching property is set.
                    if (p.Name.ToUpper() == propName.ToUpper())
                    {
                        p.SetValue(oControl, propValue, null);
                    }
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && this. components != null)
            {
                this.components.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// The cancel button is both AcceptButton and CancelButton, so Enter and Escape both
        /// cancel. Its DialogResult of Cancel also closes the dialog as it sets the flag.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SyncProgressForm));
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.cancelSyncButton = new System.Windows.Forms.Button();
            this.backgroundWorker1 = new System.ComponentModel.BackgroundWorker();
            this.SuspendLayout();
            // 
            // progressBar1
            // 
            this.progressBar1.Location = new System.Drawing.Point(12, 12);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(294, 23);
            this.progressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.progressBar1.TabIndex = 0;
            // 
            // cancelSyncButton
            // 
            this.cancelSyncButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelSyncButton.Location = new System.Drawing.Point(312, 12);
            this.cancelSyncButton.Name = "cancelSyncButton";
            this.cancelSyncButton.Size = new System.Drawing.Size(75, 23);
            this.cancelSyncButton.TabIndex = 1;
            this.cancelSyncButton.Text = "Cancel";
            this.cancelSyncButton.UseVisualStyleBackColor = true;
            this.cancelSyncButton.Click += new System.EventHandler(this.cancelSyncButton_Click);
            // 
            // backgroundWorker1
            // 
            this.backgroundWorker1.WorkerReportsProgress = true;
            this.backgroundWorker1.WorkerSupportsCancellation = true;
            this.backgroundWorker1.DoWork += new System.ComponentModel.DoWorkEventHandler(this.backgroundWorker1_DoWork);
            this.backgroundWorker1.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.backgroundWorker1_RunWorkerCompleted);
            this.backgroundWorker1.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.backgroundWorker1_ProgressChanged);
            // 
            // SyncProgressForm
            // 
            this.AcceptButton = this.cancelSyncButton;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cancelSyncButton;
            this.ClientSize = new System.Drawing.Size(399, 50);
            this.Controls.Add(this.cancelSyncButton);
            this.Controls.Add(this.progressBar1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximumSize = new System.Drawing.Size(415, 88);
            this.MinimumSize = new System.Drawing.Size(415, 88);
            this.Name = "SyncProgressForm";
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Analyzing...";
            this.Shown += new System.EventHandler(this.SyncProgressForm_Shown);
            this.ResumeLayout(false);

        }
    }
}
