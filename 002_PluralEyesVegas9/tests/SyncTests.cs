/*
 * Checks sync through the licensed path on a project of three overlapping cuts of one noise
 * recording and two unrelated noise clips. Sync clicks the main dialog's sync button and then runs
 * any further steps given. AssertInSyncWith compares the cuts' relative starts with their cut
 * points. AssertUnchanged checks that a refused, failed or cancelled sync left every event at zero
 * and unselected, with no marker added.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Sony.Vegas;
using Xunit;

namespace PluralEyesVegas9.Tests
{
    /// <summary>Sync, behind the trial check, on three cuts of one recording and two unrelated clips.</summary>
    public class SyncTests
    {
        /// <summary>
        /// Cuts start at 1.0, 3.5 and 6.25 s and last 8, 8 and 7 s, so they cover 1–9, 3.5–11.5 and
        /// 6.25–13.25 s and each pair overlaps.
        /// </summary>
        static readonly double[] CutAt = { 1.0, 3.5, 6.25 };
        /// <summary>
        /// One frame at 30000/1001 fps, about 0.0334 s, used as the tolerance for a matched start.
        /// </summary>
        const double Frame = 1001.0 / 30000;

        static Vegas Project()
        {
            float[] recording = Host.Noise(7, 16);
            return Host.Project(Host.Cut(recording, CutAt[0], 8), Host.Cut(recording, CutAt[1], 8), Host.Cut(recording, CutAt[2], 7),
                Host.Noise(8, 5), Host.Noise(9, 4));
        }

        static List<string> Sync(Vegas vegas, params Func<Form, bool>[] then)
        {
            // 0 is the licensed answer, so no trial dialog comes before the main one.
            Host.HydraTestSetDaysLeft(0);
            return Host.Run(vegas, new Func<Form, bool>[] { f => f is MainForm && Host.Click(f, "syncButton") }.Concat(then).ToArray());
        }

        static double Seconds(Timecode t)
        {
            return t.Nanos / 1e9;
        }

        /// <summary>Each cut stands where it was cut from the recording, relative to cut i.</summary>
        static void AssertInSyncWith(Vegas vegas, int i)
        {
            List<TrackEvent> events = Host.Events(vegas);
            for (int j = 0; j < CutAt.Length; j++)
            {
                // For example, with i = 0, cut 2 must start 6.25 − 1.0 = 5.25 s after cut 0, give
                // or take one frame.
                Assert.InRange(Seconds(events[j].Start - events[i].Start) - (CutAt[j] - CutAt[i]), -Frame, Frame);
            }
        }

        static void AssertUnchanged(Vegas vegas)
        {
            // Passes only if every event starts at zero, is unselected and no marker was added.
            Assert.All(Host.Events(vegas), e => Assert.True(e.Start.Nanos == 0 && !e.Selected));
            Assert.Empty(vegas.Project.Markers);
        }

        [Fact]
        public void SyncPutsMatchingEventsInPlaceWithMarkersLogAndRenders()
        {
            Vegas vegas = Project();
            // Run does not close the progress dialog, so this list also shows that the dialog
            // closed itself.
            Assert.Equal(new[] { "MainForm", "SyncProgressForm" }, Sync(vegas));
            List<TrackEvent> events = Host.Events(vegas);
            AssertInSyncWith(vegas, 0);
            Assert.Equal(0, events[0].Start.Nanos);
            // the unrelated ones follow the group; consecutive unsynced groups share one marker
            Assert.True(events[3].Start >= events[2].Start + events[2].Length && events[4].Start > events[3].Start);
            // One marker is placed at the synced group and one at the first unsynced clip, shared
            // by both unrelated clips.
            Assert.Equal(new[] { "pluraleyes 000", "pluraleyes unsynced" }, vegas.Project.Markers.Select(m => m.Label));
            Assert.Equal(new[] { events[0].Start, events[3].Start }, vegas.Project.Markers.Select(m => m.Position));
            Assert.Contains("Post hydra: finish", Host.Log(vegas));
            // Each event's media gets a rendered copy, named after its file, in the work folder.
            Assert.All(events, e => Assert.True(File.Exists(Path.Combine(Host.Folder(vegas), "pluraleyes_synctemp",
                Path.GetFileName(e.ActiveTake.MediaPath) + "_synctemp.wav"))));
        }

        [Fact]
        public void CancelInProgressStopsTheEngineAndLeavesProjectUnchanged()
        {
            Vegas vegas = Project();
            // After cancel, the engine can still be running, so its finish line is polled for up
            // to 10 s. Result 3 is the cancelled result.
            Assert.Equal(new[] { "MainForm", "SyncProgressForm" }, Sync(vegas, f => f is SyncProgressForm && Host.Click(f, "cancelSyncButton")));
            AssertUnchanged(vegas);
            for (int i = 0; i < 100 && !Host.Log(vegas).Contains("Hydra2: finish"); i++) Thread.Sleep(100);
            Assert.Contains("Hydra2: finish, result 3", Host.Log(vegas));
        }

        [Fact]
        public void LockedEventKeepsItsPlaceAndTheOthersMoveAroundIt()
        {
            Vegas vegas = Project();
            TrackEvent locked = Host.Events(vegas)[1];
            // Moved off zero and locked, this event is the anchor the other cuts must follow.
            locked.Start = Timecode.FromFrames(600);
            locked.Locked = true;
            Sync(vegas);
            Assert.Equal(Timecode.FromFrames(600), locked.Start);
            AssertInSyncWith(vegas, 1);
            Assert.Contains("Locked event was found", Host.Log(vegas));
        }

        [Fact]
        public void TwoLockedEventsAreRefusedAndUndone()
        {
            Vegas vegas = Project();
            // Locking two events makes the command refuse with a message box and undo any changes.
            Host.Events(vegas).Take(2).ToList().ForEach(e => e.Locked = true);
            string said = null;
            Assert.Equal(new[] { "MainForm", "MessageBoxForm" }, Sync(vegas, f => Host.IsMessageBox(f) && (said = Host.Text(f)) != null && Host.Close(f)));
            Assert.Contains("Found multiple locked events.", said);
            AssertUnchanged(vegas);
        }

        [Fact]
        public void EngineErrorIsShownAndUndone()
        {
            Vegas vegas = Project();
            string temp = Path.Combine(Host.Folder(vegas), "pluraleyes_synctemp");
            Directory.CreateDirectory(temp);
            // A file already standing where clip 0's render goes makes the engine fail. Last() is
            // used because the progress dialog may appear before the box.
            File.WriteAllText(Path.Combine(temp, "clip0.wav_synctemp.wav"), "a render that is no WAV");
            string said = null;
            Assert.Equal("MessageBoxForm", Sync(vegas, f => Host.IsMessageBox(f) && (said = Host.Text(f)) != null && Host.Close(f)).Last());
            Assert.Contains("Not a PCM WAV file", said);
            AssertUnchanged(vegas);
        }
    }
}
