using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Sony.Vegas;

namespace PluralEyesVegas9.Tests
{
    /// <summary>
    /// Runs the plug-in's Tools command as the example host does, on WAVs made here, and answers its dialogs.
    /// </summary>
    static class Host
    {
        public const int Rate = 16000;

        /// <summary>The trial stand-in's answer: -2 expired, -1 in trial, 0 licensed.</summary>
        [DllImport("hydra")]
        public static extern void HydraTestSetDaysLeft(int answer);

        /// <summary>Appends to the log that the engine's library holds open, if any.</summary>
        [DllImport("hydra")]
        public static extern void LogString(string message);

        /// <summary>The example host's saved project on WAVs of these samples, in a new folder.</summary>
        public static Vegas Project(params float[][] clips)
        {
            string folder = Path.Combine(Path.GetTempPath(), "pe9-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return VegasHost.Program.OpenProject(clips.Select((s, i) => WriteWav(Path.Combine(folder, "clip" + i + ".wav"), s)).ToList());
        }

        public static float[] Noise(int seed, double seconds)
        {
            Random random = new Random(seed);
            return Enumerable.Range(0, (int)(seconds * Rate)).Select(i => (float)random.NextDouble() - 0.5f).ToArray();
        }

        public static float[] Cut(float[] recording, double from, double seconds)
        {
            return recording.Skip((int)(from * Rate)).Take((int)(seconds * Rate)).ToArray();
        }

        static string WriteWav(string path, float[] samples)
        {
            using (BinaryWriter w = new BinaryWriter(File.Create(path)))
            {
                w.Write(0x46464952); w.Write(36 + samples.Length * 2); w.Write(0x45564157); w.Write(0x20746d66);
                w.Write(16); w.Write((short)1); w.Write((short)1); w.Write(Rate); w.Write(Rate * 2);
                w.Write((short)2); w.Write((short)16); w.Write(0x61746164); w.Write(samples.Length * 2);
                foreach (float s in samples) w.Write((short)(s * 32767));
            }
            return path;
        }

        public static List<TrackEvent> Events(Vegas vegas)
        {
            return vegas.Project.Tracks.SelectMany(t => t.Events).ToList();
        }

        public static string Folder(Vegas vegas)
        {
            return Path.GetDirectoryName(vegas.Project.FilePath);
        }

        /// <summary>The text of the project's latest log.</summary>
        public static string Log(Vegas vegas)
        {
            return File.ReadAllText(Directory.GetFiles(Path.Combine(Folder(vegas), "pluraleyes")).Max());
        }

        /// <summary>The file where a program of this name, made in a new folder, records that it started.</summary>
        public static string Opened(string program)
        {
            string folder = Path.Combine(Path.GetTempPath(), "pe9-" + Guid.NewGuid().ToString("N")), opened = Path.Combine(folder, "opened");
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, program), "#!/bin/sh\necho \"$0 $*\" >> '" + opened + "'\n");
            Process.Start("chmod", "+x '" + Path.Combine(folder, program) + "'").WaitForExit();
            return opened;
        }

        /// <summary>The lines recorded in the file, once there are this many (waits up to 10 s).</summary>
        public static string[] Lines(string file, int count)
        {
            for (int i = 0; i < 100 && (!File.Exists(file) || File.ReadAllLines(file).Length < count); i++) Thread.Sleep(100);
            return File.Exists(file) ? File.ReadAllLines(file) : new string[0];
        }

        /// <summary>
        /// Invokes the command. Each step in turn is offered each open dialog until it takes one (returns
        /// true; it acts through Click or Close). Other dialogs are closed once the steps are done (the
        /// progress dialog closes itself), or all after 30 s. Returns the type of each dialog seen.
        /// </summary>
        public static List<string> Run(Vegas vegas, params Func<Form, bool>[] steps)
        {
            List<string> seen = new List<string>();
            HashSet<Form> known = new HashSet<Form>();
            int taken = 0;
            DateTime end = DateTime.Now.AddSeconds(30);
            using (System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 50 })
            {
                timer.Tick += delegate
                {
                    foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Visible).Reverse().ToList())
                    {
                        if (known.Add(f)) seen.Add(f.GetType().Name);
                        if (taken < steps.Length && DateTime.Now < end)
                        {
                            if (steps[taken](f)) { taken++; break; }
                        }
                        else if (!(f is SyncProgressForm) || DateTime.Now > end)
                        {
                            Close(f);
                        }
                    }
                };
                timer.Start();
                foreach (CustomCommand command in VegasHost.Program.LoadCommands(vegas, typeof(SyncEventsModule).Assembly.Location))
                {
                    command.Invoke();
                }
            }
            if (taken < steps.Length) seen.Add("step " + taken + " not taken");
            return seen;
        }

        public static bool IsMessageBox(Form f)
        {
            return f.GetType().Name == "MessageBoxForm";
        }

        public static Control Find(Form f, string name)
        {
            return f.Controls.Find(name, true).Single();
        }

        /// <summary>Clicks the control of this name, or the button of this text.</summary>
        public static bool Click(Form f, string name)
        {
            Control control = f.Controls.Find(name, true).FirstOrDefault() ?? f.Controls.OfType<Button>().First(b => b.Text == name);
            MethodInfo onClick = typeof(Control).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance);
            f.BeginInvoke((Action)(() => onClick.Invoke(control, new object[] { EventArgs.Empty })));
            return true;
        }

        /// <summary>Turns over every check box that shows.</summary>
        public static bool Toggle(Form f)
        {
            f.BeginInvoke((Action)(() => f.Controls.OfType<CheckBox>().Where(b => b.Visible).ToList().ForEach(b => b.Checked = !b.Checked)));
            return true;
        }

        public static bool Close(Form f)
        {
            f.BeginInvoke((Action)f.Close);
            return true;
        }

        /// <summary>The dialog's title, its controls' text and, for a message box, its message.</summary>
        public static string Text(Form f)
        {
            List<string> texts = new List<string> { f.Text };
            texts.AddRange(f.Controls.Cast<Control>().Select(c => c.Text));
            if (f.GetType().Assembly == typeof(Form).Assembly)
            {
                texts.AddRange(f.GetType().GetFields(BindingFlags.NonPublic | BindingFlags.Instance)
                    .Where(x => x.FieldType == typeof(string)).Select(x => (string)x.GetValue(f)));
            }
            return string.Join("\n", texts);
        }
    }
}
