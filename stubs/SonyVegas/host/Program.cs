// Example host: stands in for the video editor that loads the plug-in. It builds a saved project
// from the WAV files named on its command line (one audio track and event each, all at the start),
// offers the WAV renderer and the render template that the plug-in asks for, loads the plug-in
// assembly, finds its module class and runs its commands, then prints where the events and markers stand.
// Usage: mono VegasHost.exe PLUGIN.dll FILE.wav FILE.wav ...
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Sony.Vegas;

namespace VegasHost
{
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: VegasHost.exe PLUGIN.dll FILE.wav ...");
                return 2;
            }
            Vegas vegas = OpenProject(args.Skip(1));
            foreach (CustomCommand command in LoadCommands(vegas, args[0]))
            {
                Console.WriteLine("{0} > {1}", command.Category, command.Name);
                command.Invoke();
            }
            foreach (Track track in vegas.Project.Tracks)
            {
                foreach (TrackEvent evnt in track.Events)
                {
                    Console.WriteLine("{0} {1}: {2}", track.Name, Path.GetFileName(evnt.ActiveTake.MediaPath), evnt.Start);
                }
            }
            foreach (Marker marker in vegas.Project.Markers)
            {
                Console.WriteLine("marker {0}: {1}", marker.Label, marker.Position);
            }
            return 0;
        }

        /// <summary>The project is saved beside the first file, as a list of its media.</summary>
        public static Vegas OpenProject(IEnumerable<string> wavFiles)
        {
            Project project = new Project();
            Vegas vegas = new Vegas(project);
            foreach (string file in wavFiles.Select(Path.GetFullPath))
            {
                AudioTrack track = new AudioTrack(project.Tracks.Count, Path.GetFileNameWithoutExtension(file));
                Media media = new Media(file);
                track.Events.Add(new TrackEvent(media, new Timecode(0.0), media.Length));
                project.Tracks.Add(track);
            }
            project.FilePath = Path.ChangeExtension(project.Tracks[0].Events[0].ActiveTake.MediaPath, ".veg");
            File.WriteAllLines(project.FilePath, project.Tracks.Select(t => t.Events[0].ActiveTake.MediaPath));
            Renderer wave = new Renderer("Wave (Microsoft)");
            wave.Templates.Add(new RenderTemplate("PluralEyes Temp File", 8000));
            vegas.Renderers.Add(wave);
            return vegas;
        }

        /// <summary>The plug-in's own dependencies load from its folder.</summary>
        public static ICollection LoadCommands(Vegas vegas, string pluginPath)
        {
            string folder = Path.GetDirectoryName(Path.GetFullPath(pluginPath));
            AppDomain.CurrentDomain.AssemblyResolve += (sender, e) =>
            {
                string file = Path.Combine(folder, new AssemblyName(e.Name).Name + ".dll");
                return File.Exists(file) ? Assembly.LoadFrom(file) : null;
            };
            Assembly plugin = Assembly.LoadFrom(pluginPath);
            Type type = plugin.GetTypes().First(t => typeof(ICustomCommandModule).IsAssignableFrom(t) && !t.IsAbstract);
            ICustomCommandModule module = (ICustomCommandModule)Activator.CreateInstance(type);
            module.InitializeModule(vegas);
            return module.GetCustomCommands();
        }
    }
}
