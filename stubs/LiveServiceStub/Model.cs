// Stand-in for the video site's live service: the programs and stations it answers about.
// Partial, so that other routes can add what they need in their own files.
using System;
using System.Collections.Generic;

namespace Stubs.LiveService
{
    /// <summary>One live program. It is on air from Start until Closed is set.</summary>
    public partial class StubProgram
    {
        public int Id { get; set; }
        public string Title { get; set; }
        public string Description { get; set; }
        public string StationId { get; set; }
        public int CasterId { get; set; }
        public string CasterName { get; set; }
        /// <summary>The start; a program read from a file without one starts when it is read.</summary>
        public DateTime Start { get; set; }
        public int Visitors { get; set; }
        public int Comments { get; set; }
        public bool MemberOnly { get; set; }
        /// <summary>The category, as the feed shows it and as the schedule's tag column holds it.</summary>
        public string Category { get; set; }
        public bool IsFace { get; set; }
        public bool IsTotsu { get; set; }
        public bool Closed { get; set; }

        public bool IsOnAir
        {
            get { return !Closed && Start <= DateTime.Now; }
        }
    }

    /// <summary>A community (co…) or a channel (ch…).</summary>
    public partial class StubStation
    {
        public string Id { get; set; }
        public string Name { get; set; }

        public string ThumbnailUri
        {
            get { return "http://icon.nimg.jp/" + (Id.StartsWith("ch") ? "channel/" : "community/") + Id + ".jpg"; }
        }
    }

    /// <summary>The programs file of a run (XmlSerializer form).</summary>
    public class StubData
    {
        public List<StubProgram> Programs { get; set; }
        public List<StubStation> Stations { get; set; }
    }
}
