// Stand-in for MGSequences, MGSequence and MGprogressCallback of the FCP XML object model
// MGDFCPOM: a sequence element's name and path, and its sync on a worker thread through the sync
// engine's stand-in (stubs/hydra), which moves the sequence's clip items by the offsets found.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Xml;

namespace MGDFCPOM
{
    /// <summary>
    /// Progress of a sync: the fraction done (negative leaves it as it is), the status word and a
    /// UTF-8 message or IntPtr.Zero.
    /// </summary>
    public delegate int MGprogressCallback(float fraction, int status, IntPtr message);

    public class MGSequences
    {
        private readonly MGXmeml m_Xmeml;
        private readonly List<XmlElement> m_Elements;

        internal MGSequences(MGXmeml xmeml, List<XmlElement> elements)
        {
            m_Xmeml = xmeml;
            m_Elements = elements;
        }

        public int Size()
        {
            return m_Elements.Count;
        }

        public MGSequence Sequence(int i)
        {
            return new MGSequence(m_Xmeml, m_Elements[i]);
        }
    }

    public class MGSequence
    {
        // The status word: the phase in the bits of 0x0fff0000, the stage or error code in those
        // of 0x000fffff. The program's Constant class holds the same values.
        private const int PPMSG_PHASE_PROGRESS = 0x00100000;
        private const int PPMSG_PHASE_AUDIO = 0x00200000;
        private const int PPMSG_PHASE_FINISHED = 0x00300000;
        private const int PPMSG_PHASE_ERROR = 0x00400000;
        // Error codes are the engine's results: 1 error, 2 no clips, 3 cancelled.
        private const int HYDRA_ERROR = 1;
        private const int HYDRA_NOCLIPS = 2;
        private const int HYDRA_CANCELED = 3;
        private const int HYDRA_OVERLAPS = 4;
        private const int HYDRA_CHRONOLOGY = 5;

        private readonly MGXmeml m_Xmeml;
        private readonly XmlElement m_Element;

        internal MGSequence(MGXmeml xmeml, XmlElement element)
        {
            m_Xmeml = xmeml;
            m_Element = element;
        }

        public string Name()
        {
            string name = MGXmeml.Text(m_Element, "name");
            if (name == null)
            {
                throw new InvalidDataException("The sequence has no name.");
            }
            return name;
        }

        public void Name(string newName)
        {
            XmlElement name = m_Element["name"];
            if (name == null)
            {
                name = m_Element.OwnerDocument.CreateElement("name");
                m_Element.PrependChild(name);
            }
            name.InnerText = newName;
        }

        /// <summary>
        /// The names of the bins that hold the sequence, then its own, joined by "/".
        /// </summary>
        public string Path()
        {
            string path = Name();
            for (XmlNode node = m_Element.ParentNode; node is XmlElement && node.Name != "project"; node = node.ParentNode)
            {
                if (node.Name == "bin")
                {
                    path = MGXmeml.Text((XmlElement)node, "name") + "/" + path;
                }
            }
            return path;
        }

        /// <summary>
        /// Starts the sync on a worker thread and returns. The callback is called from that thread.
        /// </summary>
        public void SyncAsynchronous(int chronological, int level, int markers, int hard, int replace, int debug, MGprogressCallback callback, bool flag)
        {
            MGXmeml.LogMessage(string.Format("MGDFCPOM: sync '{0}' chronological {1} level {2} markers {3} hard {4} replace {5} debug {6}\n",
                Name(), chronological, level, markers, hard, replace, debug));
            Thread worker = new Thread(delegate() { Sync(chronological, level, markers, hard, callback); });
            worker.IsBackground = true;
            worker.Start();
        }

        /// <summary>
        /// Collects the clips, runs the engine and moves the clips; at the end it calls back
        /// FINISHED, or ERROR with the engine's code (CANCELED when asked to stop) and a message,
        /// having first deleted the work folder of a sync that did not finish.
        /// </summary>
        private void Sync(int chronological, int level, int markers, int hard, MGprogressCallback callback)
        {
            int status = PPMSG_PHASE_ERROR | HYDRA_ERROR;
            string message = null;
            try
            {
                Report(callback, 0f, PPMSG_PHASE_AUDIO, null);
                Dictionary<Guid, XmlElement> clips = new Dictionary<Guid, XmlElement>();
                string request = Request(clips);
                MGXmeml.LogMessage("MGDFCPOM: request\n" + request);

                NativeMethods.SetHydraGlobals(chronological, level, markers, hard, 1, 0, 0);
                byte[] results = new byte[10 * 1024 * 1024];
                byte[] lastError = new byte[1024];
                NativeMethods.HydraProgress progress = delegate(float fraction, IntPtr stage)
                {
                    Report(callback, fraction, PPMSG_PHASE_PROGRESS | Marshal.ReadInt32(stage), null);
                    return m_Xmeml.Cancelled ? 1 : 0;
                };
                int result = NativeMethods.Hydra2Main(NativeMethods.ToNulTerminated(request), results, NativeMethods.ToNulTerminated(MGXmeml.LogPath), progress, IntPtr.Zero, lastError);
                GC.KeepAlive(progress);
                MGXmeml.LogMessage("MGDFCPOM: engine result " + result + "\n" + NativeMethods.FromNulTerminated(results));

                if (result == HYDRA_CANCELED || m_Xmeml.Cancelled)
                {
                    status = PPMSG_PHASE_ERROR | HYDRA_CANCELED;
                }
                else if (result == HYDRA_ERROR)
                {
                    message = NativeMethods.FromNulTerminated(lastError);
                }
                else if (result == HYDRA_NOCLIPS)
                {
                    status = PPMSG_PHASE_ERROR | HYDRA_NOCLIPS;
                    message = "No clips were found to sync";
                }
                else if (result != 0 && result != HYDRA_OVERLAPS && result != HYDRA_CHRONOLOGY)
                {
                    message = "An unexpected error occurred in the sync engine";
                }
                else
                {
                    Move(NativeMethods.FromNulTerminated(results), clips);
                    status = PPMSG_PHASE_FINISHED;
                    if (result == HYDRA_OVERLAPS)
                    {
                        message = "Overlapping clips were found and treated as unsynced";
                    }
                    else if (result == HYDRA_CHRONOLOGY)
                    {
                        message = "Some clips would have been out of order and were treated as unsynced";
                    }
                }
            }
            catch (Exception ex)
            {
                MGXmeml.LogMessage("MGDFCPOM: sync error " + ex + "\n");
                message = ex.Message;
            }
            if (status != PPMSG_PHASE_FINISHED)
            {
                m_Xmeml.CleanDelete();
            }
            Report(callback, status == PPMSG_PHASE_FINISHED ? 1f : -1f, status, message);
        }

        /// <summary>
        /// The engine's request: a header (host, output folder, the sequence's NTSC flag and
        /// timebase), then one record for each audio clip item whose file is a WAV: its ID, audio
        /// only, the WAV as render and media path, the clip's rate, the range in and length out -
        /// in, its start and end on the timeline, its track and item index, and no markers.
        /// </summary>
        private string Request(Dictionary<Guid, XmlElement> clips)
        {
            bool ntsc;
            int timebase;
            Rate(m_Element, false, 25, out ntsc, out timebase);
            StringBuilder request = new StringBuilder(512);
            request.Append("FCPXML\n");
            request.Append("smel\n");
            request.Append(m_Xmeml.NewWorkFolder() + System.IO.Path.DirectorySeparatorChar + "\n");
            request.Append((ntsc ? "TRUE" : "FALSE") + "\n");
            request.AppendFormat("{0}\n", timebase);
            XmlNodeList tracks = m_Element.SelectNodes("media/audio/track");
            for (int t = 0; t < tracks.Count; t++)
            {
                List<XmlElement> items = MGXmeml.Children((XmlElement)tracks[t], "clipitem", false);
                for (int e = 0; e < items.Count; e++)
                {
                    XmlElement item = items[e];
                    string wav = FilePath(item);
                    if (wav == null || !wav.EndsWith(".wav", StringComparison.OrdinalIgnoreCase))
                    {
                        MGXmeml.LogMessage("MGDFCPOM: not a WAV clip, left out: " + (wav ?? item.GetAttribute("id")) + "\n");
                        continue;
                    }
                    bool clipNtsc;
                    int clipTimebase;
                    Rate(item, ntsc, timebase, out clipNtsc, out clipTimebase);
                    long inPoint = Frames(item, "in"), outPoint = Frames(item, "out");
                    Guid id = Guid.NewGuid();
                    clips.Add(id, item);
                    request.Append(id + "\n");
                    request.Append("1\n");
                    request.Append(wav + "\n");
                    request.Append(wav + "\n");
                    request.Append((clipNtsc ? "TRUE" : "FALSE") + "\n");
                    request.AppendFormat("{0}\n", clipTimebase);
                    request.AppendFormat("{0}\n", inPoint);
                    request.AppendFormat("{0}\n", outPoint - inPoint);
                    request.AppendFormat("{0}\n", Frames(item, "start"));
                    request.AppendFormat("{0}\n", Frames(item, "end"));
                    request.AppendFormat("{0}\n", t);
                    request.AppendFormat("{0}\n", e);
                    request.Append("0\n");
                }
            }
            return request.ToString();
        }

        /// <summary>
        /// Reads the engine's groups (per clip: ID, a spare line, track, index, offset in
        /// milliseconds of its file's start in the group, drift) and moves each group's clip items
        /// so that their in points keep the offsets found from the group's earliest clip, which
        /// stays where it is. Clip items linked to a moved one (its video, its other channels)
        /// move with it.
        /// </summary>
        private void Move(string results, Dictionary<Guid, XmlElement> clips)
        {
            bool ntsc;
            int timebase;
            Rate(m_Element, false, 25, out ntsc, out timebase);
            double framesPerMs = FramesPerMs(ntsc, timebase);
            Dictionary<XmlElement, long> shifts = new Dictionary<XmlElement, long>();
            using (StringReader reader = new StringReader(results))
            {
                int numGroups = int.Parse(reader.ReadLine(), CultureInfo.InvariantCulture);
                for (int g = 0; g < numGroups; g++)
                {
                    int numClips = int.Parse(reader.ReadLine(), CultureInfo.InvariantCulture);
                    List<XmlElement> items = new List<XmlElement>();
                    List<double> offsets = new List<double>();
                    for (int c = 0; c < numClips; c++)
                    {
                        XmlElement item = clips[new Guid(reader.ReadLine())];
                        reader.ReadLine();
                        reader.ReadLine();
                        reader.ReadLine();
                        bool clipNtsc;
                        int clipTimebase;
                        Rate(item, ntsc, timebase, out clipNtsc, out clipTimebase);
                        items.Add(item);
                        offsets.Add(double.Parse(reader.ReadLine(), NumberStyles.Float, CultureInfo.InvariantCulture)
                            + Frames(item, "in") / FramesPerMs(clipNtsc, clipTimebase));
                        reader.ReadLine();
                    }
                    if (numClips == 0)
                    {
                        continue;
                    }
                    int earliest = 0;
                    for (int c = 1; c < numClips; c++)
                    {
                        if (offsets[c] < offsets[earliest])
                        {
                            earliest = c;
                        }
                    }
                    long anchor = Frames(items[earliest], "start");
                    for (int c = 0; c < numClips; c++)
                    {
                        long start = anchor + (long)Math.Round((offsets[c] - offsets[earliest]) * framesPerMs);
                        shifts[items[c]] = start - Frames(items[c], "start");
                    }
                }
            }
            foreach (XmlElement item in new List<XmlElement>(shifts.Keys))
            {
                foreach (XmlNode link in item.SelectNodes("link/linkclipref"))
                {
                    XmlElement linked = m_Element.SelectSingleNode(".//clipitem[@id='" + link.InnerText.Trim() + "']") as XmlElement;
                    if (linked != null && !shifts.ContainsKey(linked))
                    {
                        shifts.Add(linked, shifts[item]);
                    }
                }
            }
            foreach (KeyValuePair<XmlElement, long> shift in shifts)
            {
                SetFrames(shift.Key, "start", Frames(shift.Key, "start") + shift.Value);
                SetFrames(shift.Key, "end", Frames(shift.Key, "end") + shift.Value);
            }
        }

        private static void Report(MGprogressCallback callback, float fraction, int status, string message)
        {
            IntPtr text = IntPtr.Zero;
            if (message != null)
            {
                byte[] bytes = NativeMethods.ToNulTerminated(message);
                text = Marshal.AllocHGlobal(bytes.Length);
                Marshal.Copy(bytes, 0, text, bytes.Length);
            }
            try
            {
                callback(fraction, status, text);
            }
            finally
            {
                Marshal.FreeHGlobal(text);
            }
        }

        /// <summary>
        /// The element's own rate, or the given one where it has none.
        /// </summary>
        private static void Rate(XmlElement owner, bool defaultNtsc, int defaultTimebase, out bool ntsc, out int timebase)
        {
            XmlElement rate = owner["rate"];
            string sTimebase = rate == null ? null : MGXmeml.Text(rate, "timebase");
            string sNtsc = rate == null ? null : MGXmeml.Text(rate, "ntsc");
            timebase = sTimebase == null ? defaultTimebase : int.Parse(sTimebase, CultureInfo.InvariantCulture);
            ntsc = sNtsc == null ? defaultNtsc : string.Equals(sNtsc, "TRUE", StringComparison.OrdinalIgnoreCase);
        }

        private static double FramesPerMs(bool ntsc, int timebase)
        {
            return (ntsc ? timebase * 1000.0 / 1001.0 : timebase) / 1000.0;
        }

        private static long Frames(XmlElement item, string name)
        {
            string text = MGXmeml.Text(item, name);
            if (text == null)
            {
                throw new InvalidDataException("Clip item " + item.GetAttribute("id") + " has no " + name + ".");
            }
            return long.Parse(text, CultureInfo.InvariantCulture);
        }

        private static void SetFrames(XmlElement item, string name, long frames)
        {
            item[name].InnerText = frames.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// The local path of the clip's file: its pathurl (file://localhost/C%3a/..., file:///...),
        /// or that of the file element with the same id where the clip only names it.
        /// </summary>
        private string FilePath(XmlElement item)
        {
            XmlElement file = item["file"];
            if (file == null)
            {
                return null;
            }
            string url = MGXmeml.Text(file, "pathurl");
            if (url == null)
            {
                XmlElement full = m_Element.OwnerDocument.SelectSingleNode("//file[@id='" + file.GetAttribute("id") + "'][pathurl]") as XmlElement;
                if (full == null)
                {
                    return null;
                }
                url = MGXmeml.Text(full, "pathurl");
            }
            if (url.StartsWith("file://localhost", StringComparison.OrdinalIgnoreCase))
            {
                url = url.Substring("file://localhost".Length);
            }
            else if (url.StartsWith("file://", StringComparison.OrdinalIgnoreCase))
            {
                url = url.Substring("file://".Length);
            }
            string path = Uri.UnescapeDataString(url);
            if (path.Length > 2 && path[0] == '/' && path[2] == ':')
            {
                path = path.Substring(1);
            }
            return path;
        }
    }
}
