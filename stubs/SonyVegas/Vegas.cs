// Stand-in for the video editor itself as its scripting API shows it (namespace Sony.Vegas): the
// application object with its project and WAV renderer, undo blocks, and the custom commands that
// a plug-in module adds to the editor's menus.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;

namespace Sony.Vegas
{
    public class Vegas
    {
        public Vegas(Project project)
        {
            Project = project;
            Project.Active = project;
            Renderers = new Renderers();
        }

        public Project Project { get; private set; }
        public Renderers Renderers { get; private set; }

        public void UpdateUI() { }

        /// <summary>
        /// Writes a mono WAV of the range at the template's sample rate, mixed from the events'
        /// WAV media on the audio tracks that play: not muted and, when any track is soloed, soloed.
        /// </summary>
        public RenderStatus Render(string fileName, RenderTemplate template, Timecode start, Timecode length)
        {
            List<Track> tracks = Project.Tracks.Where(t => t.IsAudio() && !t.Mute).ToList();
            if (tracks.Any(t => t.Solo))
            {
                tracks = tracks.Where(t => t.Solo).ToList();
            }
            int rate = template.SampleRate;
            float[] mix = new float[(int)Math.Round(length.Seconds * rate)];
            foreach (TrackEvent evnt in tracks.SelectMany(t => t.Events))
            {
                Media media = evnt.ActiveTake.Media;
                double from = evnt.Start.Seconds, to = (evnt.Start + evnt.Length).Seconds;
                double skip = evnt.ActiveTake.Offset.Seconds - from + (media.IsSubclip() ? ((Subclip)media).Start.Seconds : 0);
                for (int i = 0; i < mix.Length; i++)
                {
                    double t = start.Seconds + (double)i / rate;
                    if (t >= from && t < to)
                    {
                        mix[i] += media.Wave.At(t + skip);
                    }
                }
            }
            try
            {
                Wave.Write(fileName, mix, rate);
                return RenderStatus.Complete;
            }
            catch (IOException)
            {
                return RenderStatus.Failed;
            }
        }
    }

    public enum RenderStatus { Complete, Canceled, Failed }

    public class Renderer
    {
        public Renderer(string fileTypeName)
        {
            FileTypeName = fileTypeName;
            Templates = new RenderTemplates();
        }

        public string FileTypeName { get; private set; }
        public RenderTemplates Templates { get; private set; }
    }

    public class Renderers : Collection<Renderer>
    {
        public Renderer FindByName(string name) { return this.FirstOrDefault(r => r.FileTypeName == name); }
    }

    public class RenderTemplate
    {
        public RenderTemplate(string name, int sampleRate)
        {
            Name = name;
            SampleRate = sampleRate;
        }

        public string Name { get; private set; }
        public int SampleRate { get; private set; }
    }

    public class RenderTemplates : Collection<RenderTemplate>
    {
        public RenderTemplate FindByName(string name) { return this.FirstOrDefault(t => t.Name == name); }
    }

    /// <summary>Cancel undoes, at Dispose, every change made to the project inside the block.</summary>
    public sealed class UndoBlock : IDisposable
    {
        private readonly Action _undo;

        public UndoBlock(string label) { _undo = Project.Active.Snapshot(); }

        public bool Cancel { get; set; }

        public void Dispose()
        {
            if (Cancel)
            {
                _undo();
            }
        }
    }

    public enum CommandCategory { Tools }

    public class CustomCommand
    {
        public CustomCommand(CommandCategory category, string name)
        {
            Category = category;
            Name = name;
        }

        public CommandCategory Category { get; private set; }
        public string Name { get; private set; }

        public event EventHandler Invoked;

        /// <summary>What the editor does when its menu item is chosen.</summary>
        public void Invoke()
        {
            if (Invoked != null)
            {
                Invoked(this, EventArgs.Empty);
            }
        }
    }

    /// <summary>What a plug-in's module class implements for the editor to load it.</summary>
    public interface ICustomCommandModule
    {
        void InitializeModule(Vegas vegas);
        ICollection GetCustomCommands();
    }
}
