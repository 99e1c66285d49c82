namespace PluralEyesVegas9
{
    using System;
    using System.Collections.Generic;
    using Sony.Vegas;

    /// <summary>
    /// An event as the sync engine placed it: its id, where it was, and its offset from its group's start.
    /// </summary>
    public class Clip
    {
        public Guid id;
        public int trackIndex;
        public int eventIndex;
        public Timecode offset;
        public bool markedForDeletion;

        public Clip(Guid id, int trackIndex, int eventIndex, Timecode offset)
        {
            this.id = id;
            this.trackIndex = trackIndex;
            this.eventIndex = eventIndex;
            this.offset = offset;
        }
    }

    /// <summary>
    /// Events whose audio matched, laid out from one start on the timeline.
    /// </summary>
    public class SyncGroup
    {
        public List<Clip> members = new List<Clip>();
        public Timecode start = new Timecode(0.0);

        public void Add(Clip clip)
        {
            members.Add(clip);
        }
    }

    public class ReachableSet
    {
        public List<SyncGroup> members = new List<SyncGroup>();

        public void Add(SyncGroup group)
        {
            members.Add(group);
        }
    }

    public class Partition
    {
        public List<ReachableSet> members = new List<ReachableSet>();

        public void Add(ReachableSet set)
        {
            members.Add(set);
        }
    }
}
