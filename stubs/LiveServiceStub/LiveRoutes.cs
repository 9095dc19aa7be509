// Stand-in for the video site's live service: the routes the live-program engine (004) reads.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Stubs.LiveService
{
    public partial class LiveServer
    {
        private static readonly XNamespace Nico = "http://live.nicovideo.jp/";
        private static readonly XNamespace Media = "http://search.yahoo.com/mrss/";

        /// <summary>The programs on air, newest first, PageSize a page; a page past the end is empty.</summary>
        [Route("live.nicovideo.jp", "/recent/rss")]
        private StubResponse RecentRss(StubRequest request)
        {
            int page = int.Parse(request.Query["p"] ?? "1");
            List<StubProgram> onAir;
            lock (SyncRoot) onAir = Programs.Where(p => p.IsOnAir).OrderByDescending(p => p.Start).ThenByDescending(p => p.Id).ToList();
            var channel = new XElement("channel",
                new XElement("title", "ニコニコ生放送"),
                new XElement(Nico + "total_count", onAir.Count));
            foreach (var program in onAir.Skip((page - 1) * PageSize).Take(PageSize))
            {
                var station = FindStation(program.StationId);
                channel.Add(new XElement("item",
                    new XElement("title", program.Title),
                    new XElement("link", "http://live.nicovideo.jp/watch/lv" + program.Id),
                    new XElement("guid", "lv" + program.Id),
                    new XElement("pubDate", program.Start.ToUniversalTime().ToString("r")),
                    new XElement("description", program.Description ?? ""),
                    program.Category == null ? null : new XElement("category", program.Category),
                    program.IsFace ? new XElement("category", "顔出し") : null,
                    program.IsTotsu ? new XElement("category", "凸待ち") : null,
                    new XElement(Media + "thumbnail", new XAttribute("url", station.ThumbnailUri)),
                    new XElement(Nico + "community_name", station.Name),
                    new XElement(Nico + "community_id", station.Id),
                    new XElement(Nico + "num_res", program.Comments),
                    new XElement(Nico + "view", program.Visitors),
                    new XElement(Nico + "member_only", program.MemberOnly ? "true" : "false"),
                    program.CasterName == null ? null : new XElement(Nico + "owner_name", program.CasterName)));
            }
            var rss = new XElement("rss", new XAttribute("version", "2.0"),
                new XAttribute(XNamespace.Xmlns + "nico", Nico), new XAttribute(XNamespace.Xmlns + "media", Media), channel);
            return StubResponse.Text(rss.ToString(), "application/rss+xml");
        }

        /// <summary>The alert server of an anonymous session.</summary>
        [Route("live.nicovideo.jp", "/api/getalertinfo")]
        private StubResponse GetAlertInfo(StubRequest request)
        {
            return StubResponse.Xml(AlertStatus(null).ToString());
        }

        /// <summary>The alert server of a signed-in session, with the stations it follows: all of them.</summary>
        [Route("live.nicovideo.jp", "/api/getalertstatus")]
        private StubResponse GetAlertStatus(StubRequest request)
        {
            // Any non-empty ticket passes here, where the real service accepts only a ticket
            // issued at sign-in.
            if (string.IsNullOrEmpty(request.Form["ticket"]))
                return StubResponse.Xml(new XElement("getalertstatus", new XAttribute("status", "fail"), new XElement("error", new XElement("code", "incorrect_account_data"))).ToString());
            lock (SyncRoot)
                return StubResponse.Xml(AlertStatus(new XElement("communities", Stations.Select(s => new XElement("community_id", s.Id)))).ToString());
        }

        private XElement AlertStatus(XElement communities)
        {
            return new XElement("getalertstatus", new XAttribute("status", "ok"), communities,
                new XElement("ms", new XElement("addr", "127.0.0.1"), new XElement("port", AlertPort), new XElement("thread", AlertThread)));
        }

        [Route("live.nicovideo.jp", "/api/getstreaminfo/")]
        private StubResponse GetStreamInfo(StubRequest request)
        {
            int id;
            var program = int.TryParse(request.Url.AbsolutePath.Substring("/api/getstreaminfo/lv".Length), out id) ? FindProgram(id) : null;
            if (program == null)
                return StubResponse.Xml(new XElement("getstreaminfo", new XAttribute("status", "fail"), new XElement("error", new XElement("code", "notfound"))).ToString());
            var station = FindStation(program.StationId);
            return StubResponse.Xml(new XElement("getstreaminfo", new XAttribute("status", "ok"),
                new XElement("request_id", "lv" + program.Id),
                new XElement("streaminfo",
                    new XElement("title", program.Title),
                    new XElement("description", program.Description ?? ""),
                    new XElement("provider_type", station.Id.StartsWith("ch") ? "channel" : "community"),
                    new XElement("default_community", station.Id)),
                new XElement("communityinfo",
                    new XElement("name", station.Name),
                    new XElement("thumbnail", station.ThumbnailUri))).ToString());
        }

        /// <summary>
        /// The schedule: programs starting in [start, end) (Unix seconds) in order of start, the
        /// left-th to right-th of them (from 1), one tab-separated row each inside a tsv element.
        /// </summary>
        [Route("live.nicovideo.jp", "/api/timeline.php")]
        private StubResponse Timeline(StubRequest request)
        {
            var query = request.Query;
            long start = long.Parse(query["start"]), end = long.Parse(query["end"]);
            int left = int.Parse(query["left"]), right = int.Parse(query["right"]);
            List<StubProgram> frame;
            lock (SyncRoot)
                frame = Programs.Where(p => ToUnixTime(p.Start) >= start && ToUnixTime(p.Start) < end)
                    .OrderBy(p => p.Start).ThenBy(p => p.Id).Skip(left - 1).Take(right - left + 1).ToList();
            var rows = frame.Select((p, i) =>
            {
                var station = FindStation(p.StationId);
                var columns = new string[19];
                columns[0] = (left + i).ToString();
                columns[1] = "lv" + p.Id;
                columns[3] = ToUnixTime(p.Start).ToString();
                columns[7] = p.Closed ? "closed" : p.IsOnAir ? "onair" : "comingsoon";
                columns[8] = p.Title;
                columns[9] = "lv" + p.Id;
                columns[10] = station.Id;
                columns[11] = station.Name;
                columns[12] = p.Description;
                columns[16] = p.Category;
                columns[17] = p.IsFace ? "face" : "";
                columns[18] = p.IsTotsu ? "totu" : "";
                return string.Join("\t", columns) + "\n";
            });
            return StubResponse.Xml(new XElement("tsv", string.Concat(rows)).ToString());
        }
    }
}
