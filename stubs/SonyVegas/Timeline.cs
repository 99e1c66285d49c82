// Stand-in for the video editor's project and timeline objects (editor API, namespace Sony.Vegas):
// tracks, events, takes, WAV media, markers and the events' custom data. Snapshot serves UndoBlock.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Sony.Vegas
{
    public class Project
    {
        internal static Project Active;

        public Project()
        {
            Tracks = new Tracks();
            Markers = new MarkerList();
            Video = new VideoProperties();
        }

        public string FilePath { get; set; }
        public Tracks Tracks { get; private set; }
        public MarkerList Markers { get; private set; }
        public VideoProperties Video { get; private set; }

        /// <summary>Returns what puts the tracks, events and markers back as they are now.</summary>
        internal Action Snapshot()
        {
            List<Track> tracks = Tracks.ToList();
            List<Marker> markers = Markers.ToList();
            List<Action> restores = tracks.Select(t => t.Snapshot()).ToList();
            return () =>
            {
                Tracks.Clear();
                tracks.ForEach(Tracks.Add);
                Markers.Clear();
                markers.ForEach(Markers.Add);
                restores.ForEach(r => r());
            };
        }
    }

    public class VideoProperties
    {
        public VideoProperties() { FrameRate = 29.97; }
        /// <summary>
        /// The frame rate is fixed at 29.97 here and has no public setter, so a script cannot
        /// change it; in the editor, a project's frame rate can be set.
        /// </summary>
        public double FrameRate { get; private set; }
    }

    public class Tracks : Collection<Track> { }

    public abstract class Track
    {
        protected Track(int index, string name)
        {
            Index = index;
            Name = name;
            Events = new TrackEvents(this);
        }

        /// <summary>
        /// Index is fixed when the track is built and does not follow the track's place in Tracks,
        /// unlike the editor, where it gives the track's current position.
        /// </summary>
        public int Index { get; private set; }
        public string Name { get; private set; }
        public TrackEvents Events { get; private set; }
        public bool Mute { get; set; }
        public bool Solo { get; set; }
        public bool Selected { get; set; }

        public bool IsAudio() { return this is AudioTrack; }

        internal Action Snapshot()
        {
            bool mute = Mute, solo = Solo, selected = Selected;
            List<TrackEvent> events = Events.ToList();
            List<Action> restores = events.Select(e => e.Snapshot()).ToList();
            return () =>
            {
                Mute = mute;
                Solo = solo;
                Selected = selected;
                Events.Clear();
                events.ForEach(Events.Add);
                restores.ForEach(r => r());
            };
        }
    }

    public class AudioTrack : Track
    {
        public AudioTrack(int index, string name) : base(index, name) { }
    }

    public class VideoTrack : Track
    {
        public VideoTrack(int index, string name) : base(index, name) { }
    }

    public class TrackEvents : Collection<TrackEvent>
    {
        private readonly Track _track;

        internal TrackEvents(Track track) { _track = track; }

        protected override void InsertItem(int index, TrackEvent item)
        {
            item.Track = _track;
            base.InsertItem(index, item);
        }
    }

    public class TrackEvent
    {
        public TrackEvent(Media media, Timecode start, Timecode length)
        {
            Takes = new List<Take> { new Take(media) };
            Start = start;
            Length = length;
            CustomData = new CustomData();
        }

        public Timecode Start { get; set; }
        public Timecode Length { get; set; }
        public bool Selected { get; set; }
        public bool Locked { get; set; }
        /// <summary>The stand-in groups no events.</summary>
        public TrackEventGroup Group { get { return null; } }
        public bool IsGrouped { get { return Group != null; } }
        public List<Take> Takes { get; private set; }
        public Take ActiveTake { get { return Takes.First(t => t.IsActive); } }
        public Track Track { get; internal set; }
        public int Index { get { return Track.Events.IndexOf(this); } }
        public CustomData CustomData { get; private set; }

        public bool IsAudio() { return Track is AudioTrack; }
        public bool IsVideo() { return Track is VideoTrack; }

        public TrackEvent Copy(Track destination, Timecode start)
        {
            TrackEvent copy = new TrackEvent(ActiveTake.Media, start, Length);
            copy.ActiveTake.Offset = ActiveTake.Offset;
            destination.Events.Add(copy);
            return copy;
        }

        /// <summary>With adjustTakes the takes move with the start, so the media keeps its place.</summary>
        public void AdjustStartLength(Timecode start, Timecode length, bool adjustTakes)
        {
            if (adjustTakes)
            {
                Takes.ForEach(t => t.Offset += start - Start);
            }
            Start = start;
            Length = length;
        }

        internal Action Snapshot()
        {
            Timecode start = Start, length = Length;
            bool selected = Selected, locked = Locked;
            List<Timecode> offsets = Takes.Select(t => t.Offset).ToList();
            Action data = CustomData.Snapshot();
            return () =>
            {
                Start = start;
                Length = length;
                Selected = selected;
                Locked = locked;
                for (int i = 0; i < Takes.Count; i++) Takes[i].Offset = offsets[i];
                data();
            };
        }
    }

    public class TrackEventGroup : Collection<TrackEvent> { }

    public class Take
    {
        internal Take(Media media)
        {
            Media = media;
            Offset = new Timecode(0.0);
        }

        public Media Media { get; private set; }
        public string MediaPath { get { return Media.FilePath; } }
        public Timecode Offset { get; internal set; }
        /// <summary>
        /// Every take reports itself active here, so ActiveTake always gives the first take in
        /// Takes; in the editor, only one take of an event is active at a time.
        /// </summary>
        public bool IsActive { get { return true; } }
    }

    /// <summary>A WAV file; its samples are read on first use.</summary>
    public class Media
    {
        private Wave _wave;

        public Media(string filePath)
        {
            FilePath = filePath;
            Markers = new MediaMarkerList();
        }

        public string FilePath { get; private set; }
        public Timecode Length { get { return Timecode.FromSeconds(Wave.Samples.Length / (double)Wave.Rate); } }
        public MediaMarkerList Markers { get; private set; }

        internal Wave Wave { get { return _wave ?? (_wave = Wave.Read(FilePath)); } }

        public bool IsSubclip() { return this is Subclip; }

        /// <summary>WAV media hold no video stream.</summary>
        public VideoStream GetVideoStreamByIndex(int index) { return null; }
    }

    public class Subclip : Media
    {
        public Subclip(Media parentMedia, Timecode start) : base(parentMedia.FilePath)
        {
            ParentMedia = parentMedia;
            Start = start;
        }

        public Media ParentMedia { get; private set; }
        public Timecode Start { get; private set; }
    }

    public class VideoStream
    {
        /// <summary>
        /// Nothing sets this in the stub, so it always reads 0, unlike the editor, where it gives
        /// the video stream's rate.
        /// </summary>
        public double FrameRate { get; private set; }
    }

    public class MediaMarker
    {
        public MediaMarker(Timecode position, string label)
        {
            Position = position;
            Label = label;
        }

        public Timecode Position { get; private set; }
        public string Label { get; private set; }
    }

    public class MediaMarkerList : Collection<MediaMarker> { }

    public class Marker
    {
        public Marker(Timecode position, string label)
        {
            Position = position;
            Label = label;
        }

        public Timecode Position { get; private set; }
        public string Label { get; private set; }
    }

    public class MarkerList : Collection<Marker> { }

    /// <summary>Data that a script keeps on an event, under its own Guid.</summary>
    public class CustomData
    {
        private readonly Dictionary<Guid, byte[]> _data = new Dictionary<Guid, byte[]>();

        public byte[] GetBytes(Guid id)
        {
            byte[] data;
            return _data.TryGetValue(id, out data) ? data : null;
        }

        public void SetBytes(Guid id, byte[] data) { _data[id] = data; }

        public void DeleteData(Guid id) { _data.Remove(id); }

        internal Action Snapshot()
        {
            Dictionary<Guid, byte[]> copy = new Dictionary<Guid, byte[]>(_data);
            return () =>
            {
                _data.Clear();
                foreach (KeyValuePair<Guid, byte[]> item in copy) _data.Add(item.Key, item.Value);
            };
        }
    }
}
