// Stand-in for the video site's station pages and station archive that the VB engine's LiveSite
// (005) reads: the community and channel thumb pages (name, level, member count) and the zlib
// archive of every community's level and member count.
using System;
using System.IO;
using System.Linq;
using System.Security;
using Ionic.Zlib;

namespace Stubs.LiveService
{
    public partial class StubStation
    {
        /// <summary>A community's level; a channel has none.</summary>
        public int Level { get; set; }
        public int MemberCount { get; set; }
    }

    public partial class LiveServer
    {
        /// <summary>A station's thumb page: its name, and for a community its level and member count.</summary>
        [Route("ext.nicovideo.jp", "/thumb_community/")]
        [Route("ext.nicovideo.jp", "/thumb_channel/")]
        private StubResponse ThumbPage(StubRequest request)
        {
            var kind = request.Url.Segments[1].Substring("thumb_".Length).TrimEnd('/');
            StubStation station;
            lock (SyncRoot) station = Stations.FirstOrDefault(s => s.Id == request.Url.Segments.Last());
            if (station == null) return StubResponse.Text(kind + " not found", "text/plain", 404);
            var counts = kind != "community" ? "" : string.Format(
                "<p class=\"community_level\">レベル：<strong>{0}</strong></p>\n" +
                "<p class=\"community_member\">メンバー：<strong>{1}</strong>人</p>\n", station.Level, station.MemberCount);
            return StubResponse.Text(string.Format(
                "<html><head><title>{0}</title></head><body>\n" +
                "<p class=\"{1}_name\"><a href=\"http://{2}.nicovideo.jp/{1}/{3}\">{0}</a></p>\n{4}</body></html>",
                SecurityElement.Escape(station.Name), kind, kind == "community" ? "com" : "ch", station.Id, counts), "text/html");
        }

        /// <summary>
        /// Every community of the list as an 8-byte little-endian record (Int32 number of the id,
        /// then the level in the high byte and the member count in the low 24 bits), in a zlib stream.
        /// </summary>
        [Route("live.nicovideo.jp", "/api/stations.dat")]
        private StubResponse StationArchive(StubRequest request)
        {
            var records = new MemoryStream();
            using (var writer = new BinaryWriter(records))
            {
                lock (SyncRoot)
                    foreach (var station in Stations.Where(s => s.Id.StartsWith("co")))
                    {
                        writer.Write(int.Parse(station.Id.Substring(2)));
                        writer.Write(station.Level << 24 | station.MemberCount & 0xFFFFFF);
                    }
            }
            return new StubResponse { StatusCode = 200, ContentType = "application/octet-stream", Body = ZlibStream.CompressBuffer(records.ToArray()) };
        }
    }
}
