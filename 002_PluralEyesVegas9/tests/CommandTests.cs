/*
 * Drives the Tools command from its first check up to the main dialog, one case per test. Each
 * test sets the trial answer, builds a saved project in a new temp folder, and hands Host.Run one
 * step per dialog it expects. It then checks the dialogs seen, their text, the project's numbered
 * logs and any program started. The answer set by HydraTestSetDaysLeft carries into later runs, so
 * every test that depends on it sets it first.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using Sony.Vegas;
using Xunit;

namespace PluralEyesVegas9.Tests
{
    /// <summary>The Tools command from its start to the main dialog.</summary>
    public class CommandTests
    {
        /// <summary>
        /// Two unrelated two-second noise clips, seeds 1 and 2, which are enough to reach the first
        /// dialog.
        /// </summary>
        static Vegas Project()
        {
            return Host.Project(Host.Noise(1, 2), Host.Noise(2, 2));
        }

        [Fact]
        public void UnsavedProjectAsksToSaveFirst()
        {
            Vegas vegas = Project();
            // With no file path, the message box is the only dialog, so the trial check and the
            // main dialog never show.
            vegas.Project.FilePath = null;
            string said = null;
            // The step stores the box's text before closing it; if no box came, Run would append
            // "step 0 not taken" and the list would not match.
            Assert.Equal(new[] { "MessageBoxForm" }, Host.Run(vegas, f => (said = Host.Text(f)) != null && Host.Close(f)));
            Assert.Contains("Please save the project first.", said);
        }

        [Fact]
        public void ExpiredTrialShowsTrialDialogWithoutContinueAfterOpeningNextNumberedLogAndClosesIt()
        {
            // -2 is the expired answer, so the trial dialog's continue button must be disabled.
            Host.HydraTestSetDaysLeft(-2);
            Vegas vegas = Project();
            bool canContinue = true;
            for (int run = 0; run < 2; run++)
            {
                // The step takes the dialog only when continue is disabled. An enabled button
                // leaves the step untaken, which adds "step 0 not taken".
                Assert.Equal(new[] { "TrialManagerForm" }, Host.Run(vegas,
                    f => f is TrialManagerForm && !(canContinue = Host.Find(f, "continueButton").Enabled) && Host.Close(f)));
            }
            string logs = Path.Combine(Host.Folder(vegas), "pluraleyes");
            // Each run opens the next numbered log, so two runs give 000 and 001.
            Assert.Equal(new[] { "pluraleyes000.dat", "pluraleyes001.dat" }, Directory.GetFiles(logs).Select(Path.GetFileName).OrderBy(n => n));
            // Written after the command has ended, this line must not reach the second log, which
            // shows the log was closed.
            Host.LogString("after the command\n");
            string log = File.ReadAllText(Path.Combine(logs, "pluraleyes001.dat"));
            Assert.Contains("DaysLeft: start", log);
            Assert.DoesNotContain("after the command", log);
        }

        [Fact]
        public void TrialDialogEnterLicenseStartsLicenseManagerFromLMDir()
        {
            Host.HydraTestSetDaysLeft(-2);
            string opened = Host.Opened("PluralEyes License Manager.exe");
            // LMDir is replaced for the test and restored in finally, or deleted if it was absent.
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"Software\Singular Software\PluralEyes"))
            {
                object lmDir = key.GetValue("LMDir");
                key.SetValue("LMDir", Path.GetDirectoryName(opened) + "/");
                try
                {
                    Assert.Equal(new[] { "TrialManagerForm" }, Host.Run(Project(),
                        f => f is TrialManagerForm && Host.Click(f, "licenseButton")));
                }
                finally
                {
                    if (lmDir == null) key.DeleteValue("LMDir"); else key.SetValue("LMDir", lmDir);
                }
            }
            // The script records "$0 $*". With no arguments the line ends in a space, so a call
            // without arguments is expected.
            Assert.EndsWith("/PluralEyes License Manager.exe ", Host.Lines(opened, 1).Single());
        }

        [Fact]
        public void InTrialMainDialogShowsVersionAndOptionsSavesEachOptionChecksUpdatesAndCancelUndoes()
        {
            // -1 is the in-trial answer, so continue stays enabled.
            Host.HydraTestSetDaysLeft(-1);
            Vegas vegas = Project();
            string version = null, summary = null, reset = null;
            bool[] saved = null;
            // MainForm appears once in the list because Run records each dialog instance only
            // once. Each settings dialog is a new instance, so SettingsForm appears twice.
            Assert.Equal(new[] { "TrialManagerForm", "MainForm", "SettingsForm", "SettingsForm" }, Host.Run(vegas,
                f => f is TrialManagerForm && Host.Click(f, "continueButton"),
                f => f is MainForm && (version = Host.Find(f, "versionLabel").Text) != null && Host.Click(f, "changeOptionsButton"),
                f => f is SettingsForm && Host.Click(f, "defaultsButton") && Host.Toggle(f) && Host.Click(f, "okButton"),
                f => f is MainForm && (summary = Host.Find(f, "optionsLabel").Text) != null && Host.Click(f, "changeOptionsButton"),
                f => f is SettingsForm && (saved = f.Controls.OfType<CheckBox>().Select(b => b.Checked).ToArray()) != null
                    && Host.Click(f, "defaultsButton") && Host.Click(f, "okButton"),
                f => f is MainForm && (reset = Host.Find(f, "optionsLabel").Text) != null && Host.Log(vegas).Contains("for updates")
                    && Host.Click(f, "cancelButton")));
            Assert.Equal(AppInfo.Version(), version);
            Assert.Contains("PluralEyes version: " + AppInfo.Version(), Host.Log(vegas));
            // Defaults followed by Toggle flip every visible box. The reset summary shows that
            // defaults leave only multiprocessing on, so toggling leaves these five on.
            Assert.Equal("Events are chronological\r\nLevel audio\r\nUse media markers\r\nTry really hard\r\nAllow subframe audio offsets\r\n", summary);
            Assert.Equal(5, saved.Count(b => b));
            Assert.Equal("Enable multiprocessing\r\n", reset);
            // Passes whether the update check finished or logged an error.
            Assert.Matches("Check(ing)? for updates (error|: finish)", Host.Log(vegas));
            // The main dialog was cancelled, so it never logs finish and adds no markers.
            Assert.DoesNotContain("MainForm: finish", Host.Log(vegas));
            Assert.Empty(vegas.Project.Markers);
        }
    }
}
