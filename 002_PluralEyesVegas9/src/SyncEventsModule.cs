/*
 * Runs an audio-driven synchronization pass over audio events in the open project and then
 * repositions those events on the timeline. HandleCommandInvoked tags each selected audio event
 * with a fresh GUID in its custom data, renders each one to a temporary WAV, and builds a
 * line-per-field text description. That description and a results buffer go to SyncProgressForm.
 * The reply text lists groups of event GUIDs with offsets. It is parsed into SyncGroups inside one
 * ReachableSet inside one Partition, and FindEvent maps each GUID back to its TrackEvent. Group
 * starts are laid out, optionally anchored to a locked event, and event starts and markers are
 * written, all inside one undo block.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Sony.Vegas;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Diagnostics;
using System.Text;

namespace PluralEyesVegas9
{
    /// <summary>
    /// Holds the per-invocation state that HandleCommandInvoked shares with its helpers. SetVegas
    /// must be called before the command fires, because nearly every method reads _vegas.
    /// SetHandler connects an instance to a command.
    /// </summary>
    public class SyncEventsModule : ILogable
    {

        protected string _audioFileName;
        protected string _baseName;
        /// <summary>
        /// Set when fewer than two audio events were selected. In that case every track and event
        /// is selected for the pass and deselected again once the description text is built.
        /// </summary>
        protected bool _bNoneSelected = false;
        protected bool _cancelByUser = false;
        /// <summary>
        /// Static, so it is shared by every instance. A value strictly between 0 and 1 blocks a new
        /// run unless _cancelByUser is set, and each run resets it to 0.
        /// </summary>
        protected static float _current;
        protected string _defaultBasePath;
        protected int _hydra2Status = 0;
        /// <summary>
        /// Key under which each event's sync GUID is stored in its CustomData. The tagging loop and
        /// GetId must use the same key, or FindEvent can never match an event.
        /// </summary>
        protected Guid _idGuid = new Guid("27755633-bdd8-4dbc-aa81-f815630ad574");
        /// <summary>
        /// True when pointers are 4 bytes, which means the current process runs as 32-bit; it is
        /// only passed on to TrialManagerForm.
        /// </summary>
        protected bool _is32BitOS = IntPtr.Size == 4;
        protected bool _isWoW64 = false;
        /// <summary>
        /// Shared 1024-byte buffer that the native calls and SyncProgressForm receive. Its contents
        /// are decoded as UTF-8 whenever an error or trial message is shown.
        /// </summary>
        protected byte[] _lastErrorMessage = new byte[1024];
        protected string _logFilePath;
        protected bool _logAvailable = false;
        protected MainForm _mainForm;
        protected int _numAudioSelected;
        protected Timecode _renderLength;
        protected Timecode _renderStart;
        /// <summary>
        /// 10 × 1024 × 1024 = 10,485,760-byte buffer handed to SyncProgressForm for the reply text.
        /// MyGetString later reads it only up to the first NUL byte.
        /// </summary>
        protected byte[] _resultsFromHydra = new byte[10 * 1024 * 1024];
        /// <summary>
        /// The newline-separated description of the selected events built in HandleCommandInvoked;
        /// it is passed to SyncProgressForm.
        /// </summary>
        private string _resultsToString = null;
        protected bool _skipHydra2 = false;

        /// <summary>
        /// Custom command under the Tools category; SetHandler is what attaches
        /// HandleCommandInvoked to a command's Invoked event.
        /// </summary>
        internal readonly CustomCommand _myToolCommand = new CustomCommand(CommandCategory.Tools, "PluralEyesCommand");

        /// <summary>
        /// Rebuilt by FindSelectedAudioEvents. SelectAllAudioEvents appends to it, so it must
        /// already exist before that method runs.
        /// </summary>
        protected List<TrackEvent> _selectedEvents = null;
        protected SyncProgressForm _syncProgressForm;
        protected Vegas _vegas = null;

        /// <summary>
        /// The process bitness check runs at construction. myIsWoW64 can throw a Win32Exception, so
        /// creating the module can fail.
        /// </summary>
        public SyncEventsModule()
        {
            _isWoW64 = myIsWoW64();
        }
        /// <summary>
        /// Adds the same amount to every group's start in every set, which keeps the spacing
        /// between groups unchanged. This is how the layout is pinned to a locked event's current
        /// position.
        /// </summary>
        public void AdjustGroupStarts(Partition P, Timecode adjust)
        {
            foreach (ReachableSet set in P.members)
            {
                foreach (SyncGroup group in set.members)
                {
                    group.start += adjust;
                }
            }
        }

        /// <summary>
        /// Lays the groups end to end from time zero. Each group starts at the frame-ceiling of the
        /// latest clip end in the previous group, where a clip's end is its group start plus offset
        /// plus length. Example: if group 0 starts at 0 with clips (offset 0 s, length 10 s) and
        /// (offset 2 s, length 12 s), latestEnd becomes 14 s and group 1 starts at 14 s rounded up
        /// to a frame boundary. It throws when a clip GUID no longer resolves to an event.
        /// </summary>
        public void CalculateSyncGroupStarts(Partition P)
        {
            LogStringB(LogTimestamp() + "Calculating start offsets of sync groups\n");
            Timecode latestEnd = new Timecode(0.0);
            Timecode groupStart = new Timecode(0.0);
            foreach (ReachableSet set in P.members)
            {
                foreach (SyncGroup group in set.members)
                {
                    group.start = groupStart;
                    // Resetting to the group's own start means a group with no clips, or whose
                    // clips all end before its start, leaves the next group at this same start.
                    latestEnd = groupStart;
                    foreach (Clip clip in group.members)
                    {
                        TrackEvent evnt = FindEvent(clip.id);
                        if (null == evnt)
                        {
                            throw new MyException("Could not find the event with ID: " + clip.id.ToString() + "\n");
                        }
                        Timecode start = clip.offset + groupStart;
                        Timecode length = new Timecode(0.0);
                        // For a grouped event the longest member sets the length, so a longer
                        // video sibling still reserves room before the next group.
                        if (evnt.IsGrouped)
                        {
                            TrackEventGroup evntgrp = evnt.Group;
                            foreach (var el in evntgrp)
                            {
                                if (el.Length > length)
                                {
                                    length = el.Length;
                                }
                            }
                        }
                        else
                        {
                            length = evnt.Length;
                        }
                        if ((start + length) > latestEnd)
                        {
                            latestEnd = start + length;
                        }
                    }
                    // Rounding up to a whole frame keeps the next group on a frame boundary and
                    // never earlier than the last clip end.
                    groupStart = QuantizeCeil(latestEnd);
                }
            }
        }
       
        /// <summary>
        /// Reached through the CancelException catch in HandleCommandInvoked, which then also
        /// cancels the undo block.
        /// </summary>
        private static void CancelExceptionHandler()
        {
            MessageBox.Show("Cancelled", "PluralEyes", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        /// <summary>
        /// Picks the next numbered log name in _defaultBasePath, so _defaultBasePath must already
        /// be set and end with a backslash. Example: if pluraleyes000.dat and pluraleyes004.dat
        /// exist, the result is pluraleyes005.dat. The number is capped at 999, so once that file
        /// exists the same name keeps being returned.
        /// </summary>
        public string CreateLogPath()
        {
            // A folder that did not exist cannot hold older logs, so the first number is returned
            // right away.
            if (!Directory.Exists(_defaultBasePath))
            {
                Directory.CreateDirectory(_defaultBasePath);
                return _defaultBasePath + "pluraleyes000.dat";
            }
            String[] existingLogs = Directory.GetFiles(_defaultBasePath, "pluraleyes???.dat", SearchOption.TopDirectoryOnly);
            int most = -1;
            foreach (String existingLog in existingLogs)
            {
                String justTheLogNumber = Path.GetFileNameWithoutExtension(existingLog);
                // The name must have at least three characters after the prefix; Substring then
                // takes exactly those three. Names whose three characters do not parse as an
                // integer are ignored.
                if (justTheLogNumber.Length > "pluraleyes".Length + 2)
                {
                    justTheLogNumber = justTheLogNumber.Substring("pluraleyes".Length, 3);
                    int currentnum;
                    bool ok = Int32.TryParse(justTheLogNumber, out currentnum);
                    if (ok)
                    {
                        most = Math.Max(currentnum, most);
                    }
                }
            }
            // With no usable logs, most goes from -1 to 0, which gives "000".
            most++;
            most = Math.Min(most, 999);
            return _defaultBasePath + "pluraleyes" + most.ToString("D3") + ".dat";
        }

        /// <summary>
        /// Renders the timeline range from start for length with the given template. A Canceled
        /// status becomes a CancelException, which shows the "Cancelled" box and cancels the undo
        /// block. Any status other than Complete throws an Exception listing the file, renderer,
        /// template and range, which MyExceptionHandler displays.
        /// </summary>
        public void DoRender(string fileName, Renderer rndr, RenderTemplate rndrTemplate, Timecode start, Timecode length)
        {
            LogStringB(LogTimestamp() + "Rendering to: " + fileName + "\n");
            RenderStatus status = _vegas.Render(fileName, rndrTemplate, start, length);
            if (RenderStatus.Complete == status)
            {
                // everything is ok, keep going!
                return;
            }
            else if (RenderStatus.Canceled == status)
            {
                throw new CancelException();
            }
            else
            {
                StringBuilder message = new StringBuilder("Render failed:\n");
                message.Append("\n    file name: ");
                message.Append(fileName);
                message.Append("\n    Renderer: ");
                message.Append(rndr.FileTypeName);
                message.Append("\n    Template: ");
                message.Append(rndrTemplate.Name);
                message.Append("\n    Start Time: ");
                message.Append(start.ToString());
                message.Append("\n    Length: ");
                message.Append(length.ToString());
                throw new Exception(message.ToString());
            }
        }

        /// <summary>
        /// Visits each clip of the partition in set, group and clip order, and resolves its event
        /// and active-take media path through FindEvent.
        /// </summary>
        public void DumpGroups(string title, Partition P)
        {
            int i = 0;
            foreach (ReachableSet set in P.members)
            {
                int j = 0;
                foreach (SyncGroup group in set.members)
                {
                    int k = 0;
                    foreach (Clip clip in group.members)
                    {
                        TrackEvent evnt = FindEvent(clip.id);
                        String tname = evnt.ActiveTake.MediaPath;
                        k++;
                    }
                    j++;
                }
                i++;
            }
        }

        /// <summary>
        /// Linear scan over every event on audio tracks, comparing the GUID stored under _idGuid.
        /// It returns the first match, or null if nothing matches. Only audio tracks are searched,
        /// which matches the tagging loop, since that loop tags events on audio tracks only. The
        /// method is called once per clip in several passes, so its cost grows with events × clips.
        /// </summary>
        private TrackEvent FindEvent(Guid id)
        {
            foreach (Track track in _vegas.Project.Tracks)
            {
                if (track.IsAudio())
                {
                    foreach (TrackEvent evnt in track.Events)
                    {
                        Guid id2;
                        if (GetId(evnt, out id2))
                        {
                            if (id2 == id)
                            {
                                return evnt;
                            }
                        }
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Starts a fresh list each call and collects the selected events from audio tracks only.
        /// </summary>
        public void FindSelectedAudioEvents()
        {
            _selectedEvents = new List<TrackEvent>();
            foreach (Track track in _vegas.Project.Tracks)
            {
                if (track.IsAudio())
                {
                    foreach (TrackEvent evnt in track.Events)
                    {
                        if (evnt.Selected)
                        {
                            _selectedEvents.Add(evnt);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the containing directory of fullPath with exactly one trailing backslash. For
        /// example, "C:\proj\a.veg" gives "C:\proj\", and the TrimEnd keeps a root folder from
        /// ending in "\\".
        /// </summary>
        public string GetBasePath(string fullPath)
        {
            FileInfo fileInfo = new FileInfo(fullPath);
            string parent = fileInfo.DirectoryName;
            return parent.TrimEnd(new char[] { '\\' }) + "\\";
        }

        /// <summary>
        /// Starts from the project's NTSC flag and timebase. Audio events keep those values. For
        /// video events, the first video stream of the active take is normalized with
        /// NormalizeFramerate. Events that are neither audio nor video also keep the project
        /// values.
        /// </summary>
        public void GetFrameRate(TrackEvent evnt, bool projectNtsc, int projectTimebase, out bool ntsc, out int timebase)
        {
            ntsc = projectNtsc;
            timebase = projectTimebase;
            if (evnt.IsAudio())
            {
                return;
            }
            else if (evnt.IsVideo())
            {
                foreach (Take take in evnt.Takes)
                {
                    if (take.IsActive)
                    {
                        Double framerate = take.Media.GetVideoStreamByIndex(0).FrameRate;
                        NormalizeFramerate(framerate, out ntsc, out timebase);
                    }
                }
            }
        }

        /// <summary>
        /// A missing or empty custom-data entry means the event was never tagged, so the method
        /// returns false and an empty Guid. The Guid(byte[]) constructor needs exactly 16 bytes,
        /// which is what Guid.ToByteArray writes in the tagging loop.
        /// </summary>
        private bool GetId(TrackEvent evnt, out Guid retval)
        {
            byte[] data = evnt.CustomData.GetBytes(_idGuid);
            if (data == null || data.Length == 0) {
                retval = new Guid();
                return false;
            }
            retval = new Guid(data);
            return true;
        }

        /// <summary>
        /// The in point is the take's offset in frames, plus the subclip's start when the media is
        /// a subclip, which places it in the underlying file. The out point adds the event length.
        /// Example: offset 100, subclip start 50 and length 200 give in 150 and out 350. It returns
        /// true when the event is exactly as long as its media.
        /// </summary>
        public bool GetInOutPoints(TrackEvent evnt, out long inPoint, out long outPoint)
        {
            Media media = evnt.ActiveTake.Media;
            inPoint = evnt.ActiveTake.Offset.FrameCount;
            if (media.IsSubclip())
            {
                Subclip subclip = (Subclip)media;
                inPoint += subclip.Start.FrameCount;
            }
            outPoint = inPoint + evnt.Length.FrameCount;
            return (evnt.Length == evnt.ActiveTake.Media.Length);
        }
        /// <summary>
        /// Puts "_undrifted" before the extension in the same folder; for example "D:\a\clip.wav"
        /// becomes "D:\a\clip_undrifted.wav".
        /// </summary>
        public string GetCorrectDriftPath(string audioPath) 
        {
            StringBuilder driftPath = new StringBuilder();
            driftPath.Append(Path.GetDirectoryName(audioPath));
            driftPath.Append("\\");
            driftPath.Append(Path.GetFileNameWithoutExtension(audioPath));
            driftPath.Append("_undrifted");
            driftPath.Append(Path.GetExtension(audioPath));
            return driftPath.ToString();   
        }

        /// <summary>
        /// Returns only a file name, with no directory; for example "x\take.wav" becomes
        /// "take_sb.wav".
        /// </summary>
        public string GetLevelAudioPath(string renderpath)
        {
            StringBuilder sb_path = new StringBuilder();

            sb_path.Append(Path.GetFileNameWithoutExtension(renderpath));
            sb_path.Append("_sb");
            sb_path.Append(Path.GetExtension(renderpath));

            return sb_path.ToString();
        }

        /// <summary>
        /// Returns the media path of the first active take, or an empty string when no take is
        /// active.
        /// </summary>
        public string GetMediaFilePath(TrackEvent evnt)
        {
            string result = "";
            foreach (Take take in evnt.Takes)
            {
                if (take.IsActive)
                {
                    result = take.MediaPath;
                    break;
                }
            }
            return result;
        }
        public string GetRenderPath(TrackEvent evnt)
        {
            Media media = evnt.ActiveTake.Media;
            string audioPath;
            if (media.IsSubclip())
            {
                Subclip subclip = (Subclip)media;
                audioPath = subclip.ParentMedia.FilePath;
            }
            else
            {
                audioPath = GetMediaFilePath(evnt);
            }
            StringBuilder renderPath = new StringBuilder();

            renderPath.Append(Path.GetDirectoryName(audioPath));
            renderPath.Append("\\pluraleyes_synctemp\\");
            Directory.CreateDirectory(renderPath.ToString());
            renderPath.Append(Path.GetFileName(audioPath));
            long inPoint, outPoint;
            if (GetInOutPoints(evnt, out inPoint, out outPoint))
            {
                renderPath.AppendFormat("_synctemp.wav", inPoint, outPoint);
            }
            else
            {
                renderPath.AppendFormat("_{0}_{1}_synctemp.wav", inPoint, outPoint);
            }
            return renderPath.ToString();
        }

        /// <summary>
        /// Returns the event's timeline start and end, measured in frames.
        /// </summary>
        public void GetStartEndPoints(TrackEvent evnt, out long start, out long end)
        {
            start = evnt.Start.FrameCount;
            end = start + evnt.Length.FrameCount;
        }

        /// <summary>
        /// Runs one whole sync pass in this order: checks and logging, trial check, options dialog,
        /// selection and folder checks, tagging and rendering, the native sync dialog, reply
        /// parsing, anchoring to a locked event, moving or truncating, and the final repositioning.
        /// Each stage relies on state that the earlier stages set.
        /// </summary>
        public void HandleCommandInvoked(object sender, EventArgs args)
        {
            // Every project change, including GUID tags, mute and solo toggles, new tracks, moved
            // events and markers, falls inside this one undo entry. Setting undo.Cancel discards
            // them together.
            using (UndoBlock undo = new UndoBlock("PluralEyes Synchronization"))
            {
                try
                {
                    // The project must be saved first, because the working folder and the log
                    // location are both derived from its file path.
                    if (_vegas.Project.FilePath == null)
                    {
                        throw new MyException("Please save the project first.");
                    }

                    // The working folder is a "pluraleyes\" subfolder next to the project file,
                    // and it must be set before CreateLogPath runs.
                    _defaultBasePath = GetBasePath(_vegas.Project.FilePath) + "pluraleyes\\";
                    _logFilePath = CreateLogPath();
                    // A nonzero result is treated as failure. _logAvailable is only set after
                    // success, so LogStringB calls made before that do nothing.
                    int result = NativeMethods.InitLogging(_logFilePath);
                    if (result != 0)
                    {
                        MessageBox.Show("Error opening log file " + _logFilePath, "Error", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Error);
                        throw new CancelException();
                    }
                    _logAvailable = true;
                    LogStringB(LogTimestamp() + "Project path: " + _vegas.Project.FilePath + "\n");
                    LogStringB(LogTimestamp() + "PluralEyes version: " + AppInfo.Version() + "\n");
                    LogStringB(LogTimestamp() + Environment.OSVersion.ToString() + "\n");
                    LogStringB(LogTimestamp() + "Culture: " + System.Globalization.CultureInfo.CurrentCulture.Name + "\n");

                    LogStringB(LogTimestamp() + "_defaultBasePath: " + _defaultBasePath + "\n");

                    LogStringB(LogTimestamp() + "DaysLeft: start\n");
                    // A result of -2 shows the trial form with Continue disabled and ends the
                    // command without cancelling the undo block. A result of -1 shows the form and
                    // then continues. Any other value goes straight on.
                    result = NativeMethods.DaysLeft(_lastErrorMessage);
                    if (result == -2)
                    {
                        Encoding.UTF8.GetString(_lastErrorMessage);
                        TrialManagerForm tmForm = new TrialManagerForm(Encoding.UTF8.GetString(_lastErrorMessage),
                            _is32BitOS, _isWoW64);
                        tmForm.disableContinue();
                        tmForm.ShowDialog();
                        return;
                    }
                    else if (result == -1)
                    {
                        TrialManagerForm tmForm = new TrialManagerForm(Encoding.UTF8.GetString(_lastErrorMessage),
                            _is32BitOS, _isWoW64);
                        tmForm.ShowDialog();
                    }
                    LogStringB(LogTimestamp() + "DaysLeft: finish\n");
                    
                    LogStringB(LogTimestamp() + "MainForm: start\n");
                    _mainForm = new MainForm(this);
                    // A Cancel result from the options dialog cancels the undo block and returns;
                    // the finally block still closes logging.
                    DialogResult dr = _mainForm.ShowDialog();
                    undo.Cancel = (dr == DialogResult.Cancel);
                    if (undo.Cancel)
                    {
                        return;
                    }
                    _mainForm.Close();
                    _mainForm.Dispose();
                    Application.DoEvents();
                    // The settings are saved after the dialog. Later steps read them as ints,
                    // where 1 means the option is on.
                    PluralEyesVegas9.Properties.Settings.Default.Save();
                    LogStringB(LogTimestamp() + "MainForm: finish\n");

                    LogStringB(LogTimestamp() + "Directory setup: start\n");
                    // A previous run whose progress is strictly between 0 and 1, and was not
                    // cancelled by the user, blocks this one.
                    if (_current > 0 && _current < 1.0 && !_cancelByUser)
                    {
                        throw new MyException("Last operation is still in progress.");
                    }
                    _current = 0.0f;
                    _cancelByUser = false;
                    FindSelectedAudioEvents();
                    // With zero or one selected audio event there is nothing to sync against, so
                    // every track and every event is selected. The later loop still tags only
                    // events on audio tracks.
                    if (_selectedEvents.Count == 0 || _selectedEvents.Count == 1)
                    {
                        _bNoneSelected = true;
                        SelectAllEvents(true);
                    }
                    // A locked group counts as one. More than one locked selection would give
                    // conflicting anchors for the layout that follows.
                    if (NumSelectedAndLocked() > 1)
                    {
                        throw new MyException("Found multiple locked events.  Only one event can be locked.");
                    }
                    LogStringB(LogTimestamp() + "_defaultBasePath: " + _defaultBasePath + "\n");

                    LogStringB(LogTimestamp() + "Checking file\n");
                    // A plain file with the folder's name would stop the folder from being
                    // created.
                    FileInfo outFileInfo = new FileInfo(_defaultBasePath);
                    if (outFileInfo.Exists)
                    {
                        throw new MyException("There is already a file called\n" + _defaultBasePath + "\nPlease rename it");
                    }
                    LogStringB(LogTimestamp() + "Checking directory\n");
                    DirectoryInfo outdirInfo = new DirectoryInfo(_defaultBasePath);
                    if (!outdirInfo.Exists)
                    {
                        outdirInfo.Create();
                    }

                    LogStringB(LogTimestamp() + "Directory setup: finish\n");

                    LogStringB(LogTimestamp() + "Render setup: start\n");
                    // The renderer and the template are both looked up by exact name, and each one
                    // is required.
                    Renderer rndr = _vegas.Renderers.FindByName("Wave (Microsoft)");
                    if (null == rndr)
                    {
                        throw new MyException("Could not find renderer:\nWave (Microsoft)");
                    }
                    RenderTemplate rndrTemplate = rndr.Templates.FindByName("PluralEyes Temp File");
                    if (null == rndrTemplate)
                    {
                        throw new MyException("Could not find render template:\nPluralEyes Temp File");
                    }
                    LogStringB(LogTimestamp() + "Render setup: finish\n");

                    LogStringB(LogTimestamp() + "resultsTo: start\n");
                    // Header lines in fixed order: "VEGAS", "smel", the base path, the project
                    // NTSC flag, and the project timebase. A per-event block follows for each
                    // selected audio event.
                    StringBuilder resultsTo = new StringBuilder(512);
                    resultsTo.Append("VEGAS\n");
                    resultsTo.Append("smel\n");
                    resultsTo.Append(_defaultBasePath+ "\n");
                    double framerate = _vegas.Project.Video.FrameRate;
                    bool ntsc;
                    int timebase;
                    NormalizeFramerate(framerate, out ntsc, out timebase);
                    String projectNTSC = ntsc ? "TRUE" : "FALSE";
                    resultsTo.Append(projectNTSC + "\n");
                    resultsTo.AppendFormat("{0}\n", timebase);
                    // The original mute and solo state is recorded here because soloing for each
                    // render changes it; the state is restored after the loop.
                    Dictionary<Track, bool> muteTable = new Dictionary<Track, bool>();
                    Dictionary<Track, bool> soloTable = new Dictionary<Track, bool>();
                    foreach (Track track in _vegas.Project.Tracks)
                    {
                        muteTable.Add(track, track.Mute);
                        soloTable.Add(track, track.Solo);
                    }
                    foreach (Track track in _vegas.Project.Tracks)
                    {
                        if (track.IsAudio())
                        {
                            foreach (TrackEvent evnt in track.Events)
                            {
                                if (evnt.Selected)
                                {
                                    //// writing $id; ////
                                    Guid id = Guid.NewGuid();
                                    byte[] idByteArray = id.ToByteArray();
                                    evnt.CustomData.DeleteData(_idGuid);
                                    evnt.CustomData.SetBytes(_idGuid, idByteArray);
                                    resultsTo.Append(id + "\n");

                                    ////  put in 1 for a event containing audio only //
                                    resultsTo.Append(HasVideo(evnt) ? "0\n" : "1\n");

                                    // All audio mute and solo flags are cleared first. Then only
                                    // this event's track, or the audio tracks of its group, is
                                    // soloed, so the render over the event's range contains just
                                    // that audio.
                                    if (evnt.IsGrouped)
                                    {
                                        PutTracksIntoGoodState();
                                        foreach (TrackEvent tmp in evnt.Group)
                                        {
                                            if (tmp.Track.IsAudio())
                                            {
                                                tmp.Track.Solo = true;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        PutTracksIntoGoodState();
                                        if (track.IsAudio())
                                        {
                                            track.Solo = true;
                                        }
                                    }
                                    string renderpath = GetRenderPath(evnt);
                                    LogStringB(LogTimestamp() + "renderPath: " + renderpath + "\n");
                                    // An existing render file is reused as is and is not rendered
                                    // again.
                                    if (!File.Exists(renderpath))
                                    {
                                        DoRender(renderpath, rndr, rndrTemplate, evnt.Start, evnt.Length);
                                    }
                                    // The fields after the render path are, in order: media path,
                                    // NTSC flag, timebase, 0, length in frames, timeline start,
                                    // timeline end, track index, event index and marker count. The
                                    // reader takes lines by position, so this order must stay in
                                    // step with it.
                                    resultsTo.Append(renderpath + "\n");
                                    resultsTo.Append(GetMediaFilePath(evnt) + "\n");
                                    bool fileNTSC;
                                    int fileTimebase;
                                    GetFrameRate(evnt, ntsc, timebase, out fileNTSC, out fileTimebase);
                                    String eventNTSC = fileNTSC ? "TRUE" : "FALSE";
                                    resultsTo.Append(eventNTSC + "\n");
                                    resultsTo.AppendFormat("{0}\n", fileTimebase);
                                    long inPoint;
                                    long outPoint;
                                    GetInOutPoints(evnt, out inPoint, out outPoint);
                                    long eventstart, eventend;
                                    GetStartEndPoints(evnt, out eventstart, out eventend);
                                    resultsTo.AppendFormat("{0}\n", 0);
                                    resultsTo.AppendFormat("{0}\n", eventend - eventstart);
                                    long tlPositionStart, tlPositionEnd;
                                    GetStartEndPoints(evnt, out tlPositionStart, out tlPositionEnd);
                                    resultsTo.AppendFormat("{0}\n", tlPositionStart);
                                    resultsTo.AppendFormat("{0}\n", tlPositionEnd);
                                    resultsTo.AppendFormat("{0}\n", track.Index);
                                    resultsTo.AppendFormat("{0}\n", evnt.Index);
                                    MediaMarkerList markers = evnt.ActiveTake.Media.Markers;
                                    // $numMarkers
                                    resultsTo.AppendFormat("{0}\n", markers.Count);
                                    // For each marker, there should be 3 lines:
                                    //   $markerName
                                    //   $markerPos
                                    //   $markerEnd
                                    foreach (MediaMarker item in markers)
                                    {
                                        resultsTo.AppendFormat("{0}\n", item.Label);
                                        // Marker positions are made relative to the in point.
                                        // Example: a marker at media frame 400 with in point 150
                                        // is written as 250.
                                        resultsTo.AppendFormat("{0}\n", item.Position.FrameCount - inPoint);
                                        resultsTo.AppendFormat("{0}\n", item.Position.FrameCount - inPoint);
                                    }
                                } // if evnt.slected
                            } // foreach evnt
                        } // if track.IsAudio
                    } // foreach track in _vegas.Project.Tracks
                    // Restores the mute and solo flags recorded before rendering, for every track.
                    foreach (Track track in _vegas.Project.Tracks)
                    {
                        track.Mute = muteTable[track];
                        track.Solo = soloTable[track];
                    }
                    _vegas.UpdateUI();

                    _resultsToString = resultsTo.ToString();
                    // When every event was selected for the pass, they are deselected again here,
                    // but only after the description text has been built.
                    if (_bNoneSelected)
                    {
                        SelectAllEvents(false);
                    }
                    LogStringB(LogTimestamp() + "resultsTo: finish\n");

                    LogStringB(LogTimestamp() + "Hydra prep: start\n");
                    LogStringB(LogTimestamp() + "Sync options:\n");
                    bool anyOptions = false;
                    // Only options stored as 1 are listed in the log; "(none)" is written when
                    // none are on.
                    if (1 == Properties.Settings.Default.levelaudio)
                    {
                        LogStringB("  Level audio\n"); anyOptions = true;
                    }
                    if (1 == Properties.Settings.Default.chronological)
                    {
                        LogStringB("  Clips are chronological\n"); anyOptions = true;
                    }
                    if (1 == Properties.Settings.Default.usemarkers)
                    {
                        LogStringB("  Use media markers\n"); anyOptions = true;
                    }
                    if (1 == Properties.Settings.Default.tryreallyhard)
                    {
                        LogStringB("  Try really hard\n"); anyOptions = true;
                    }
                    if (1 == Properties.Settings.Default.noquantize)
                    {
                        LogStringB("  Allow subframe audio offsets\n"); anyOptions = true;
                    }
                    if (1 == Properties.Settings.Default.useMultiprocessing)
                    {
                        LogStringB("  Enable multiprocessing\n"); anyOptions = true;
                    }
                    if (1 == Properties.Settings.Default.correctdrift)
                    {
                        LogStringB("  Correct drift\n"); anyOptions = true;
                    }
                    if (!anyOptions)
                    {
                        LogStringB("(none)\n");
                    }
                    // Pushes the current options through NativeMethods before the progress form
                    // starts.
                    NativeMethods.SetHydraGlobals(Properties.Settings.Default.chronological,
                        Properties.Settings.Default.levelaudio,
                        Properties.Settings.Default.usemarkers,
                        Properties.Settings.Default.tryreallyhard,
                        1,
                        Properties.Settings.Default.useMultiprocessing,
                        Properties.Settings.Default.useMultiprocessing);

                    LogStringB(LogTimestamp() + "Hydra prep: finish\n");

                    DialogResult syncDialogResult;
                    try
                    {
                        if (_skipHydra2)
                        {
                            throw new SkipHydra2Exception();
                        }
                        LogStringB(LogTimestamp() + "SyncProgressForm: start\n");
                        // The form receives the description, the results buffer, the log path and
                        // the error buffer. Its dialog result decides what happens next: Cancel
                        // discards the changes, Abort shows the error text and discards them, and
                        // any other result goes on to parse the reply.
                        _syncProgressForm = new SyncProgressForm(_resultsToString, _resultsFromHydra, _logFilePath, _lastErrorMessage);
                        // See if the syncProgressForm could be created
	                    if (null == _syncProgressForm || _syncProgressForm.IsDisposed)
	                    {
		                    throw new MyException("Could not create sync progress form");
	                    }
                        syncDialogResult = _syncProgressForm.ShowDialog();
                        LogStringB(LogTimestamp() + "SyncProgressForm: finish\n");
                    }
                    catch (SkipHydra2Exception)
                    {
                        throw new Exception("Not implemented");
                    }

                    LogStringB(LogTimestamp() + "Post hydra: start\n");
                    {
                        if (DialogResult.Cancel == syncDialogResult)
                        {
                            undo.Cancel = true;
                            return;
                        }
                        else if (DialogResult.Abort == syncDialogResult)
                        {
                            MessageBox.Show(Encoding.UTF8.GetString(_lastErrorMessage), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            undo.Cancel = true;
                            return;
                        }
                        else
                        {
                            // The buffer is decoded up to the first NUL byte, so bytes left over
                            // from earlier contents are ignored.
                            String resultsFromHydra2 = MyGetString(_resultsFromHydra);
                            LogStringB("----- ResultsFromFile2 begin -----\n");
                            LogStringB(resultsFromHydra2);
                            LogStringB("----- ResultsFromFile2 end -----\n");
                            List<SyncGroup> groups = new List<SyncGroup>();
                            using (StringReader results = new StringReader(resultsFromHydra2))
                            {
                                // First line should be a number indicating the number groups
                                System.Globalization.CultureInfo culture = new System.Globalization.CultureInfo("en-US");
                                String str = results.ReadLine();
                                bool ok;
                                int numGroups;
                                // The reply starts with the group count. Running out of lines
                                // makes ReadLine return null; TryParse then fails and a
                                // MyException is thrown.
                                ok = Int32.TryParse(str, out numGroups);
                                if (!ok)
                                {
                                    throw new MyException("Not a valid number of groups: " + str);
                                }
                                for (int groupNum = 0; groupNum < numGroups; groupNum++)
                                {
                                    // Then a number indicating the number of events in that group
                                    str = results.ReadLine();
                                    int numEvents;
                                    ok = Int32.TryParse(str, out numEvents);
                                    if (!ok)
                                    {
                                        throw new MyException("Not a valid number of events: " + str);
                                    }
                                    // A group with zero events adds nothing to groups, so it gets
                                    // neither a marker nor a number later.
                                    if (0 == numEvents)
                                    {
                                        continue;
                                    }
                                    SyncGroup group = new SyncGroup();
                                    for (int eventNum = 0; eventNum < numEvents; eventNum++)
                                    {
                                        // Read in event guid
                                        str = results.ReadLine();
                                        Guid id;
                                        try
                                        {
                                            // The per-event reply lines are, in order: GUID, one
                                            // ignored line, track index, event index, offset in
                                            // milliseconds, and a seconds value used for drift
                                            // correction.
                                            id = new Guid(str);
                                        }
                                        catch (Exception e)
                                        {
                                            throw new MyException("GUID error: " + e.Message + ": " + str);
                                        }
                                        // Skip unrequired strings
                                        results.ReadLine();

                                        // Read in track number
                                        str = results.ReadLine();
                                        int trackIndex;
                                        ok = Int32.TryParse(str, out trackIndex);
                                        if (!ok)
                                        {
                                            throw new MyException("Not a valid track number: " + str);
                                        }
                                        str = results.ReadLine();
                                        int eventIndex;
                                        ok = Int32.TryParse(str, out eventIndex);
                                        if (!ok)
                                        {
                                            throw new MyException("Not a valid track number: " + str);
                                        }
                                        // Read offset in ms
                                        str = results.ReadLine();
                                        float offsetInMilliseconds;
                                        ok = Single.TryParse(str, System.Globalization.NumberStyles.Float, culture, out offsetInMilliseconds);
                                        if (!ok)
                                        {
                                            throw new MyException("Invalid ms string: " + str);
                                        }
                                        // This offset is relative to the group's start, which
                                        // CalculateSyncGroupStarts sets later.
                                        Timecode offset = Timecode.FromMilliseconds(offsetInMilliseconds);
                                        // Read offset in seconds
                                        str = results.ReadLine();
                                        double offsetInSecs;
                                        ok = Double.TryParse(str, System.Globalization.NumberStyles.Float, culture, out offsetInSecs);
                                        if (!ok)
                                        {
                                            throw new MyException("Invalid float string: " + str);
                                        }
                                        // Drift correction runs only for audio events when the
                                        // setting is 1 and the seconds value is nonzero. It writes
                                        // to the "_undrifted" path next to the source. Result
                                        // codes 1 to 3 are reported in a message box, while 0 and
                                        // any other code pass silently.
                                        bool correctDrift = (Properties.Settings.Default.correctdrift == 1);
                                        TrackEvent trkEvent = FindEvent(id);
                                        if (trkEvent.IsAudio() && (correctDrift) && (offsetInSecs != 0.0))
                                        {
                                            String MediaFilePath = GetMediaFilePath(trkEvent);
                                            MessageBox.Show(MediaFilePath + "\n" + GetCorrectDriftPath(MediaFilePath));
                                            int correctDriftResult = NativeMethods.CorrectDrift(GetMediaFilePath(trkEvent), GetCorrectDriftPath(MediaFilePath), offsetInSecs, _lastErrorMessage);
                                            switch (correctDriftResult)
                                            {
                                                case 0: //Success, audio was corrected
                                                    break;
                                                case 1: //No change needed
                                                    MessageBox.Show("Correct drift: no correction needed");
                                                    break;
                                                case 2: //Corrections too large to process
                                                    MessageBox.Show("Correct drift: requested correction is too large");
                                                    break;
                                                case 3:
                                                    MessageBox.Show("Correct drift:" + Encoding.UTF8.GetString(_lastErrorMessage));    
                                                    break;
                                                default:
                                                    break;
                                            }
                                        }
                                        group.Add(new Clip(id, trackIndex, eventIndex, offset));
                                    }
                                    groups.Add(group);
                                }
                            }

                            // Every parsed group goes into a single ReachableSet, and that set
                            // into a single Partition, so all later passes walk one flat list of
                            // groups.
                            Partition P = new Partition();

                            // Combine into a partition
                            ReachableSet reachable = new ReachableSet();
                            foreach (SyncGroup group in groups)
                            {
                                reachable.Add(group);
                            }
                            P.Add(reachable);

                            // Calculate start offsets
                            CalculateSyncGroupStarts(P);

                            // Look for locked events
                            LogStringB(LogTimestamp() + "Looking for locked events: start\n");
                            // Finds the first clip whose event, or any member of its event's
                            // group, is locked. Its start becomes the anchor for the whole layout.
                            Boolean found = false;
                            // Stays at zero here and serves as the earliest allowed timeline
                            // position in the moving, truncation and marker checks.
                            Timecode timeLimit = new Timecode(0.0);
                            foreach (ReachableSet set in P.members)
                            {
                                foreach (SyncGroup group in set.members)
                                {
                                    foreach (Clip clip in group.members)
                                    {
                                        TrackEvent evnt = FindEvent(clip.id);
                                        if (null == evnt)
                                        {
                                            throw new MyException("Could not find the event with ID: " + clip.id.ToString() + "\n");
                                        }
                                        if (evnt.IsGrouped)
                                        {
                                            TrackEventGroup evntgrp = evnt.Group;
                                            foreach (var el in evntgrp)
                                            {
                                                if (el.Locked)
                                                {
                                                    found = true;
                                                    break;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            if (evnt.Locked) found = true;
                                        }
                                        if (found)
                                        {
                                            // The shift is the locked event's current start minus
                                            // its computed start. Example: a group start of 14 s,
                                            // a clip offset of 1 s and the locked event at 60 s
                                            // give +45 s, which moves every group. The locked
                                            // event then ends up exactly where it already was.
                                            AdjustGroupStarts(P, evnt.Start - group.start - clip.offset);
                                            break;
                                        }
                                    }
                                    if (found)
                                    {
                                        break;
                                    }
                                }
                                if (found)
                                {
                                    break;
                                }
                            }
                            LogStringB(LogTimestamp() + "Locked event was " + (found ? "found\n" : "not found\n"));
                            LogStringB(LogTimestamp() + "Looking for locked events: finish\n");

                            // Check to see if we will be removing or moving any events
                            bool performTruncation = false;
                            bool performMoving = false;
                            if (found)
                            {
                                LogStringB(LogTimestamp() + "Checking if events will be truncated or moved: start\n");
                                foreach (ReachableSet set in P.members)
                                {
                                    foreach (SyncGroup group in set.members)
                                    {
                                        foreach (Clip clip in group.members)
                                        {
                                            TrackEvent evnt = FindEvent(clip.id);
                                            if (null == evnt)
                                            {
                                                throw new MyException("Could not find the event with ID: " + clip.id.ToString() + "\n");
                                            }
                                            if (((group.start + clip.offset) + evnt.Length) < timeLimit)
                                            {
                                                performMoving = true;
                                            }
                                            else if ((group.start + clip.offset) < timeLimit)
                                            {
                                                performTruncation = true;
                                            }
                                        }
                                    }
                                }
                                if (performMoving)
                                {
                                    LogStringB(LogTimestamp() + "Event(s) will be moved\n");
                                }
                                if (performTruncation)
                                {
                                    LogStringB(LogTimestamp() + "Event(s) will be truncated\n");
                                }
                                LogStringB(LogTimestamp() + "Checking if events will be truncated or moved: finish\n");
                            }

                            // The user must confirm each kind of change; Cancel throws a
                            // MyException, which discards the whole sync through the undo block.
                            // The two "Moved Events" tracks are created at the end of the track
                            // list, but they are added only when events will be moved.
                            if (performMoving || performTruncation)
                            {
                                int trackCount = _vegas.Project.Tracks.Count;
                                Track videoTrack = new VideoTrack(trackCount, "Moved Events");
                                Track audioTrack = new AudioTrack(trackCount + 1, "Moved Events");
                                Timecode insertionPoint = timeLimit;
                                List<TrackEvent> trkEvents = new List<TrackEvent>();
                                if (performTruncation)
                                {
                                    StringBuilder msg = new StringBuilder("Because an event is locked, some other events will need to be shortened.\n\n");
                                    msg.Append("Press OK to allow these changes, or Cancel to discard the sync results");
                                    DialogResult box = MessageBox.Show(msg.ToString(), "Event Changes", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning);
                                    if (box == DialogResult.Cancel)
                                    {
                                        throw new MyException("Cancelled");
                                    }
                                }
                                if (performMoving)
                                {
                                    StringBuilder msg = new StringBuilder("Because an event is locked, some other events will need to be moved to a new track.\n\n");
                                    msg.Append("Press OK to allow these changes, or Cancel to discard the sync results");
                                    DialogResult box = MessageBox.Show(msg.ToString(), "Event Changes", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning);
                                    if (box == DialogResult.Cancel)
                                    {
                                        throw new MyException("Cancelled");
                                    }
                                    _vegas.Project.Tracks.Add(videoTrack);
                                    _vegas.Project.Tracks.Add(audioTrack);
                                }
                                LogStringB(LogTimestamp() + "Moving/truncating events: start\n");
                                foreach (ReachableSet set in P.members)
                                {
                                    foreach (SyncGroup group in set.members)
                                    {
                                        foreach (Clip clip in group.members)
                                        {
                                            TrackEvent evnt = FindEvent(clip.id);
                                            if (null == evnt)
                                            {
                                                throw new MyException("Could not find the event with ID: " + clip.id.ToString() + "\n");
                                            }
                                            // A clip that lies wholly before the limit has its
                                            // event, or each audio and video member of its group,
                                            // copied onto the new tracks. The copies are placed
                                            // back to back from the limit; example: moved clips of
                                            // 5 s and 3 s land at 0 s and 5 s. The clip is then
                                            // marked for deletion, and the originals are queued
                                            // for removal.
                                            if (((group.start + clip.offset) + evnt.Length) < timeLimit)
                                            {
                                                if (evnt.IsGrouped)
                                                {
                                                    TrackEventGroup evntgrp = evnt.Group;
                                                    foreach (TrackEvent tmp in evntgrp)
                                                    {
                                                        if (tmp.IsVideo())
                                                        {
                                                            tmp.Copy(videoTrack, insertionPoint);
                                                            trkEvents.Add(tmp);
                                                        }
                                                        if (tmp.IsAudio())
                                                        {
                                                            tmp.Copy(audioTrack, insertionPoint);
                                                            trkEvents.Add(tmp);
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    if (evnt.IsVideo())
                                                    {
                                                        evnt.Copy(videoTrack, insertionPoint);
                                                        trkEvents.Add(evnt);
                                                    }
                                                    if (evnt.IsAudio())
                                                    {
                                                        evnt.Copy(audioTrack, insertionPoint);
                                                        trkEvents.Add(evnt);
                                                    }
                                                }
                                                clip.markedForDeletion = true;
                                                insertionPoint = insertionPoint + evnt.Length;
                                            }
                                            else if ((group.start + clip.offset) < timeLimit)
                                            {
                                                // For a clip that crosses the limit, the event's
                                                // start is moved in by AdjustStartLength. The clip's
                                                // offset is then reset so that the clip's computed
                                                // start equals the limit.
                                                Timecode newStart = QuantizeFloor(group.start + clip.offset);
                                                Timecode newEnd = evnt.Length + newStart;
                                                Timecode offset = evnt.Start - newStart;
                                                if (evnt.IsGrouped)
                                                {
                                                    TrackEventGroup evntgrp = evnt.Group;
                                                    foreach (TrackEvent tmp in evntgrp)
                                                    {
                                                        tmp.AdjustStartLength(offset, newEnd, true);
                                                    }
                                                }
                                                else
                                                {
                                                    evnt.AdjustStartLength(offset, newEnd, true);
                                                }
                                                clip.offset = timeLimit - group.start;
                                            }
                                        }
                                        // Marked clips leave their group so the final pass does
                                        // not reposition them. Each queued original is then
                                        // removed from whichever track still holds it.
                                        group.members.RemoveAll(delegate(Clip C) { return C.markedForDeletion; });
                                        foreach (var evnt in trkEvents)
                                        {
                                            foreach (var track in _vegas.Project.Tracks)
                                            {
                                                if (track.Events.Contains(evnt))
                                                {
                                                    track.Events.Remove(evnt);
                                                }
                                            }
                                        }
                                    }
                                }
                                LogStringB(LogTimestamp() + "Moving/truncating events: finish\n");
                            }

                            // When noquantize is 0, audio starts are rounded to frames too;
                            // otherwise audio keeps sub-frame offsets.
                            bool usequantize = (Properties.Settings.Default.noquantize == 0);
                            // Now we finally actually adjust the events
                            int syncgroupcount = 0;
                            // A run of single-clip groups shares one "pluraleyes unsynced" marker,
                            // and only the first group in the run adds it. syncgroupcount advances
                            // only after multi-clip groups. Example: group sizes 3, 1, 1, 2 give
                            // the markers "pluraleyes 000", "pluraleyes unsynced", no marker, and
                            // "pluraleyes 001".
                            bool unsyncmarkerprev = false;     // for unsynced markers
                            bool markeradd = true;     // for suppressing unsynced markers
                            foreach (ReachableSet set in P.members)
                            {
                                foreach (SyncGroup group in set.members)
                                {
                                    LogStringB(LogTimestamp() + "Processing group " + syncgroupcount.ToString() + "\n");
                                    Timecode groupstart = group.start;
                                    MarkerList ml = _vegas.Project.Markers;
                                    if (group.members.Count > 0)
                                    {
                                        string description;
                                        if (group.members.Count == 1)
                                        {
                                            markeradd = !unsyncmarkerprev;
                                            description = "pluraleyes unsynced";
                                            unsyncmarkerprev = true;
                                        }
                                        else 
                                        {
                                            description = "pluraleyes " + syncgroupcount.ToString("D3");
                                            unsyncmarkerprev = false;
                                            markeradd = true;
                                        }
                                        if (markeradd)
                                        {
                                            // suppress .v9 error with markers before the timeline
                                            Timecode markerstart = groupstart;
                                            // A marker that would fall before timeLimit is clamped
                                            // to it.
                                            if (markerstart < timeLimit)
                                            {
                                                markerstart = timeLimit;
                                            }
                                            Marker marker = new Marker(markerstart, description);
                                            ml.Add(marker);
                                        }
                                        int events = 0;
                                        foreach (Clip clip in group.members)
                                        {
                                            LogStringB(LogTimestamp() + "  Processing event " + events.ToString() + "\n");
                                            TrackEvent evnt = FindEvent(clip.id);
                                            if (null == evnt)
                                            {
                                                throw new MyException("Could not find the event with ID: " + clip.id.ToString() + "\n");
                                            }
                                            Timecode origStart = clip.offset + groupstart;
                                            // Video starts are rounded to the nearest frame; audio
                                            // starts use the same value, or the exact time when
                                            // quantizing is off.
                                            Timecode videoStart = Quantize(origStart);
                                            Timecode audioStart = usequantize ? videoStart : origStart;
                                            // We need to handle grouping specially here. If the event is grouped,
                                            // we need to move all siblings that are in the same group by the same amount
                                            // as the primary event. So use the videoStart if this is video, and audioStart
                                            // if this is audio.
                                            if (evnt.IsGrouped)
                                            {
                                                TrackEventGroup evntgrp = evnt.Group;
                                                foreach (var el in evntgrp)
                                                {
                                                    // Every member of the group is given the same
                                                    // absolute start, videoStart or audioStart by its
                                                    // type, whatever spacing the members had before.
                                                    el.Start = (el.IsVideo() ? videoStart : audioStart);
                                                }
                                            }
                                            else
                                            {
                                                evnt.Start = (evnt.IsVideo() ? videoStart : audioStart);
                                            }
                                            events++;
                                        } // foreach clip in group
                                        if (!unsyncmarkerprev)
                                        {
                                            syncgroupcount++;
                                        }
                                    } // if group.members.count > 0
                                } // foreach group
                            } // foreach P.member
                            LogStringB(LogTimestamp() + "Post hydra: finish\n");
                        }
                    }
                }
                catch (CancelException ce)
                {
                    // A CancelException shows an information box; any other exception shows an
                    // error box and is logged. Both cancel the undo block, which reverts every
                    // change made so far.
                    CancelExceptionHandler();
                    undo.Cancel = true;
                }
                catch (Exception ex)
                {
                    MyExceptionHandler(ex);
                    undo.Cancel = true;
                }
                finally
                {
                    // We're done with the logging library, shut it down on every path
                    // (we'll start back up in the other project when we want to sync again).
                    NativeMethods.CloseLogging();
                }
            }
        }

        /// <summary>
        /// A null Group means the event is not grouped, so only its own type counts. Otherwise any
        /// video member of the group makes the result true.
        /// </summary>
        public bool HasVideo(TrackEvent evnt)
        {
            TrackEventGroup g = evnt.Group;
            if (g == null)
            {
                return evnt.IsVideo();
            }
            foreach (TrackEvent e in g)
            {
                if (e.IsVideo())
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Does nothing until InitLogging has succeeded. Messages are sent as UTF-8 bytes and carry
        /// their own "\n".
        /// </summary>
        public void LogStringB(String msg)
        {
            if (!_logAvailable)
            {
                return;
            }
            byte[] bMsg = Encoding.UTF8.GetBytes(msg);
            NativeMethods.LogString(bMsg);
        }

        public void LogStringWithTimestamp(String msg)
        {
            LogStringB(LogTimestamp() + msg);
        }


        /// <summary>
        /// The message is always shown. It is written to the log only when logging has started,
        /// because an exception can occur before that point.
        /// </summary>
        public void MyExceptionHandler(Exception e)
        {
            MessageBox.Show(e.Message, "PluralEyes Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            if (_logAvailable)
            {
                LogStringB(LogTimestamp() + "Exception: " + e.Message + "\n");
            }
        }

        /// <summary>
        /// Decodes the whole buffer and cuts the text at the first NUL. For example, bytes for
        /// "3\n" followed by zeros give "3\n".
        /// </summary>
        public String MyGetString(byte[] buffer)
        {
            String retval = Encoding.UTF8.GetString(buffer);
            int endOfString = retval.IndexOf('\0');
            if (endOfString >= 0)
            {
                retval = retval.Remove(endOfString);
            }
            return retval;
        }

        /// <summary>
        /// Checks to see if the operating system is a 64-bit operating system.
        /// Note that this will result in a return value of false if Vegas is being run as
        /// a 64-bit process on a 64-bit operating system.
        /// </summary>
        /// <returns></returns>
        private bool myIsWoW64()
        {
            bool retVal = false;
            // The version becomes major + minor/10, so 5.1 gives 5.1 and 6.1 gives 6.1. Below 5.1
            // the native check is skipped and false is returned.
            decimal osVersion = new Decimal(Environment.OSVersion.Version.Major) + new Decimal(Environment.OSVersion.Version.Minor) / 10;
            if (osVersion >= 5.1m) 
            {
                Process currentProcess = System.Diagnostics.Process.GetCurrentProcess();
                IntPtr currentHandle = currentProcess.Handle;
                // A false return from IsWow64Process becomes a Win32Exception built from the last
                // Win32 error.
                bool returnVal = NativeMethods.IsWow64Process(currentHandle, out retVal);
                if (!returnVal)
                {
                    throw new System.ComponentModel.Win32Exception();
                }
                return retVal;
            }
            else
            {
                return retVal;
            }
        }

        public string LogTimestamp()
        {
            DateTime now = DateTime.Now;
            // Local time as a four-digit year and two-digit month, day, hour, minute and second,
            // followed by a space, so callers can append the message directly.
            return string.Format("{0:####}-{1:00}-{2:00} {3:00}:{4:00}:{5:00} ",
                now.Year, now.Month, now.Day, now.Hour, now.Minute, now.Second);
        }

        /// <summary>
        /// Decides whether f is closer to a whole number as it is, or after multiplying by 1.001,
        /// the NTSC factor. Example: 29.97 × 1.001 = 29.99997, which is nearer 30 than 29.97 is, so
        /// the result is ntsc true with timebase 30. For 25.0 the error as given is 0, so the
        /// result is ntsc false with timebase 25. When the two errors are equal, NTSC wins.
        /// </summary>
        public void NormalizeFramerate(double f, out bool ntsc, out int timebase)
        {
            double ntscValue = ((1001.0 * f) / 1000.0);
            double pal_error = f - Math.Floor(f + .5);
            double ntsc_error = ntscValue - Math.Floor(ntscValue + .5);
            if (Math.Abs(pal_error) < Math.Abs(ntsc_error))
            {
                ntsc = false;
                timebase = (int)Math.Floor(f + .5);
            }
            else
            {
                ntsc = true;
                timebase = (int)Math.Floor(ntscValue + .5);
            }
        }

        /// <summary>
        /// Checks every track, not only audio tracks. A selected locked member of a group adds 1/k,
        /// where k is the number of locked members in that group. A group with all k locked members
        /// selected therefore totals 1. Convert.ToInt32 rounds to the nearest even integer, so 0.5
        /// becomes 0 and 1.5 becomes 2.
        /// </summary>
        public int NumSelectedAndLocked()
        {
            double total = 0.0;
            foreach (Track track in _vegas.Project.Tracks)
            {
                foreach (TrackEvent evnt in track.Events)
                {
                    if (evnt.Selected && evnt.Locked)
                    {
                        if (evnt.IsGrouped)
                        {
                            // Each locked event of a group adds its share, so a
                            // locked group counts as one.
                            double numLocked = 0.0;
                            foreach (TrackEvent grpevnt in evnt.Group)
                            {
                                if (grpevnt.Locked)
                                {
                                    numLocked += 1.0;
                                }
                            }
                            total += 1.0 / numLocked;
                        }
                        else
                        {
                            total += 1.0;
                        }
                    }
                }
            }
            return Convert.ToInt32(total);
        }

        /// <summary>
        /// Clears mute and solo on audio tracks only; video tracks are left as they are.
        /// </summary>
        public void PutTracksIntoGoodState()
        {
            foreach (Track track in _vegas.Project.Tracks)
            {
                if (track.IsAudio())
                {
                    track.Mute = false;
                    track.Solo = false;
                }
            }
        }

        /// <summary>
        /// Returns whichever of the floor and ceiling frame values the time is nearer to, by
        /// comparing Nanos against their midpoint. A time exactly at the midpoint goes up.
        /// </summary>
        private static Timecode Quantize(Timecode timecode)
        {
            Timecode floor = QuantizeFloor(timecode);
            Timecode ceil = QuantizeCeil(timecode);
            long mid = (floor.Nanos + ceil.Nanos) / 2L;
            return ((timecode.Nanos >= mid) ? ceil : floor);
        }

        private static Timecode QuantizeFloor(Timecode timecode)
        {
            return Timecode.FromFrames(timecode.FrameCount);
        }

        /// <summary>
        /// Moves up one frame only when the time lies past the boundary that QuantizeFloor gives. A
        /// time already on a boundary is returned as is.
        /// </summary>
        private static Timecode QuantizeCeil(Timecode timecode)
        {
            Timecode t = Timecode.FromFrames(timecode.FrameCount);
            if (timecode.Nanos > t.Nanos)
            {
                return Timecode.FromFrames(timecode.FrameCount + 1L);
            }
            return t;
        }

        /// <summary>
        /// Changes only the audio events that are not yet selected, and appends each one to
        /// _selectedEvents.
        /// </summary>
        public void SelectAllAudioEvents(bool select)
        {
            foreach (Track track in _vegas.Project.Tracks)
            {
                if (track.IsAudio())
                {
                    foreach (TrackEvent evnt in track.Events)
                    {
                        if (!evnt.Selected)
                        {
                            evnt.Selected = select;
                            _selectedEvents.Add(evnt);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Sets the flag on every track and on every event, audio and video alike.
        /// </summary>
        public void SelectAllEvents(bool select)
        {
            foreach (Track track in _vegas.Project.Tracks)
            {
                track.Selected = select;
                foreach (TrackEvent evnt in track.Events)
                {
                    evnt.Selected = select;
                }
            }
        }

        /// <summary>
        /// Sets a delegate for handling execution of a custom command.
        /// </summary>
        /// <param name="aCommand">Command to set</param>
        /// <returns>CustomCommand with delegate attached</returns>
        public CustomCommand SetHandler(CustomCommand aCommand)
        {
            // Each call adds one more subscription, so attaching the same command twice would run
            // the sync twice per invocation.
            aCommand.Invoked += new EventHandler(HandleCommandInvoked);
            return aCommand;
        }

        public void SetVegas(Vegas vegas)
        {
            // Must run before the command is invoked, since the handler and its helpers all read
            // the project through _vegas.
            _vegas = vegas;
        }
    }
}
