// Stand-in for the video editor's Timecode (editor API, namespace Sony.Vegas): a time on the
// timeline in nanoseconds; frames count at the active project's frame rate.
using System;

namespace Sony.Vegas
{
    /// <summary>
    /// Holds a time as whole nanoseconds. Milliseconds and seconds round to the nearest nanosecond,
    /// and frame counts convert at the active project's frame rate, or at 29.97 when no project is
    /// active.
    /// </summary>
    public sealed class Timecode
    {
        private readonly long _nanos;

        public Timecode(double milliseconds) : this((long)Math.Round(milliseconds * 1e6)) { }

        private Timecode(long nanos) { _nanos = nanos; }

        public long Nanos { get { return _nanos; } }

        public long FrameCount { get { return (long)Math.Floor(_nanos * Rate / 1e9 + 1e-6); } }

        internal double Seconds { get { return _nanos / 1e9; } }

        private static double Rate
        {
            get { return Project.Active == null ? 29.97 : Project.Active.Video.FrameRate; }
        }

        public static Timecode FromFrames(long frames) { return new Timecode((long)Math.Round(frames * 1e9 / Rate)); }

        public static Timecode FromMilliseconds(double milliseconds) { return new Timecode(milliseconds); }

        internal static Timecode FromSeconds(double seconds) { return new Timecode((long)Math.Round(seconds * 1e9)); }

        public static Timecode operator +(Timecode a, Timecode b) { return new Timecode(a._nanos + b._nanos); }
        public static Timecode operator -(Timecode a, Timecode b) { return new Timecode(a._nanos - b._nanos); }
        public static bool operator <(Timecode a, Timecode b) { return a._nanos < b._nanos; }
        public static bool operator >(Timecode a, Timecode b) { return a._nanos > b._nanos; }
        public static bool operator <=(Timecode a, Timecode b) { return a._nanos <= b._nanos; }
        public static bool operator >=(Timecode a, Timecode b) { return a._nanos >= b._nanos; }
        public static bool operator ==(Timecode a, Timecode b) { return Equals(a, b); }
        public static bool operator !=(Timecode a, Timecode b) { return !Equals(a, b); }

        public override bool Equals(object obj) { return obj is Timecode && ((Timecode)obj)._nanos == _nanos; }
        public override int GetHashCode() { return _nanos.GetHashCode(); }
        public override string ToString() { return TimeSpan.FromTicks(_nanos / 100).ToString(); }
    }
}
