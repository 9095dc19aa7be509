/*
 * Pages through an RSS feed of live programs. BaseUri is a format string whose {0} receives a page
 * number, and each ReadPage call advances CurrentPageCount, downloads and parses that page, and
 * turns its items into a FeedingLivePrograms list stamped with the server's Date header. The
 * constructor and ChangeURL probe page 1 to learn SizePerPage, then rewind with ResetPage so the
 * caller's first ReadPage again reads page 1. An empty page seen after the first read since a
 * reset records the previous page number as RecentLastPage. Network and parse failures are retried
 * with delays and end as RssFeedingException.
 */
using System;
using System.Xml;
using System.Net;
using Alsario.NamaAlert.Model;
using Alsario.NamaAlert.Engine.Lists;
using System.IO;
using System.Threading;

namespace Alsario.NamaAlert.Engine.Feeder
{
    internal class NicoLiveLiveInfoFeeder
    {
        public NicoLiveLiveInfoFeeder(string baseUri, string userAgent)
        {
            this.SizePerPage = Define.InvalidValue;
            this.RecentLastPage = Define.InvalidValue;
            this.IsResetFirstFeeding_ = true;
            this.CurrentProgramCount = Define.InvalidValue;
            this.BaseUri_ = baseUri;
            UserAgent = userAgent;
            // Probe failures are swallowed, leaving SizePerPage at InvalidValue (-1); the probe
            // has advanced CurrentPageCount to 1, hence the ResetPage that follows.
            try
            {
                FeedingLivePrograms buff = ReadPage();
                SizePerPage = buff.Count;
            }
            catch (Exception)
            {
            }
            ResetPage();
        }

        public int SizePerPage { get; private set; }
        public int CurrentProgramCount { get; private set; }
        /// <summary>
        /// True until the first ReadPage after a reset, so an empty first page never sets
        /// RecentLastPage to 0.
        /// </summary>
        private bool IsResetFirstFeeding_;
        private string BaseUri_;
        public string BaseUri
        {
            get
            {
                return BaseUri_;
            }
        }

        public void ChangeURL(string newUriFormat)
        {
            // Null, empty or whitespace-only formats are ignored and leave all state untouched.
            if (newUriFormat == null || newUriFormat.Trim().Length == 0)
                return;
            this.RecentLastPage = Define.InvalidValue;
            this.IsResetFirstFeeding_ = true;
            this.SizePerPage = Define.InvalidValue;
            this.BaseUri_ = newUriFormat;
            // Rewinds before probing so the probe reads page 1 of the new feed, then rewinds again
            // so the next caller read starts there too.
            ResetPage();
            try
            {
                FeedingLivePrograms buff = ReadPage();
                SizePerPage = buff.Count;
            }
            catch (Exception)
            {
            }
            ResetPage();
        }
        public string UserAgent { get; private set; }

        public FeedingLivePrograms ReadPage()
        {
            FeedingLivePrograms Result = null;
            DateTime HTTPHeaderTime = new DateTime();
            XmlDocument doc = null;
            WebResponse response = null;
            // One counter is shared by XML and general failures, so with ExternalRetryLimit 3
            // there are at most four attempts in all, three seconds apart. Each attempt calls
            // GetResponse again, which advances CurrentPageCount, so a retry fetches the following
            // page.
            int Counter = 0;
            while (true)
            {
                try
                {
                    response = GetResponse();
                    doc = BuildDocument(response);
                    HTTPHeaderTime = GetHeaderTime(response);
                    break;
                }
                catch (RssFeedingException)
                {
                    // These come from GetResponse or BuildDocument after their own limits were
                    // hit, so they propagate without another outer retry.
                    throw;
                }
                catch (XmlException e)
                {
                    if (Counter < Define.ExternalRetryLimit)
                    {
                        Thread.Sleep(Define.InternalRetryDelay);
                        Counter++;
                        continue;
                    }
                    throw new RssFeedingException("XMLパースエラーの結果発生するページスキップがリミットを超えました", ErrorLevel.Heavy, e);
                }
                catch (Exception e)
                {
                    if (Counter < Define.ExternalRetryLimit)
                    {
                        Thread.Sleep(Define.InternalRetryDelay);
                        Counter++;
                        continue;
                    }
                    else
                    {
                        throw new RssFeedingException(string.Format("リトライリミットの回数{0}を超えました", Define.ExternalRetryLimit), ErrorLevel.Intermediate, e);
                    }
                }
                finally
                {
                    // Runs on success, retry and rethrow alike; the empty catch also absorbs the
                    // failure when response is still null.
                    try
                    {
                        response.Close();
                    }
                    catch
                    {
                    }
                }
            }
            // Runs outside the retry loop, so parse errors in the item fields propagate from
            // ReadPage unwrapped.
            Result = BuildList(doc, HTTPHeaderTime);
            // Only page 1 may raise SizePerPage: e.g. a failed probe leaves -1, and a later page-1
            // read of 20 items sets it to 20.
            if (CurrentPageCount == 1 && SizePerPage < Result.Count)
                SizePerPage = Result.Count;
            if (Result.Count == 0 && !IsResetFirstFeeding_)
            {
                // Example: after a reset, pages 1 to 3 hold items and page 4 comes back empty, so
                // RecentLastPage becomes 3.
                RecentLastPage = CurrentPageCount - 1;
            }
            IsResetFirstFeeding_ = false;
            return Result;
        }

        private DateTime GetHeaderTime(WebResponse response)
        {
            DateTime Result = new DateTime();
            try
            {
                // A missing header makes Parse throw on null and falls back to the local clock; a
                // value marked GMT is converted to local time, matching DateTime.Now.
                Result = DateTime.Parse(response.Headers.Get("Date"));
            }
            catch
            {
                Result = DateTime.Now;
            }
            return Result;
        }

        private HttpWebResponse GetResponse()
        {
            HttpWebResponse response = null;
            int Counter = 0;
            while (true)
            {
                // The counter is pre-incremented on every pass, including HTTP retries, so a
                // failed request skips its page. With RssFeedLimit 100, reaching page 100 throws,
                // so pages 1 to 99 are readable.
                if (++CurrentPageCount >= Define.RssFeedLimit)
                    throw new RssFeedingException("読み込みのページリミットに達しました｡", ErrorLevel.Heavy);
                // The current page number fills the {0} placeholder of BaseUri.
                HttpWebRequest request = WebRequest.Create(string.Format(BaseUri, CurrentPageCount)) as HttpWebRequest;
                request.UserAgent = UserAgent;
                try
                {
                    response = request.GetResponse() as HttpWebResponse;
                }
                catch
                {
                    if (Counter < Define.ExternalRetryLimit)
                    {
                        Thread.Sleep(Define.InternalRetryDelay);
                        Counter++;
                        continue;
                    }
                    else
                        throw new RssFeedingException("HttpWebResponseの取得に失敗しました", ErrorLevel.Heavy);
                }
                break;
            }
            return response;
        }

        private XmlDocument BuildDocument(WebResponse response)
        {
            // The whole body is copied into a MemoryStream because the repair pass in the Stream
            // overload must rewind and reread it.
            byte[] Buff = new byte[1000];
            int count = 1;
            try
            {
                using (MemoryStream Str = new MemoryStream())
                {
                    using (var ResponseStream = response.GetResponseStream())
                    {
                        // count starts at 1 only to enter the loop; the last Read returns 0 and
                        // writes nothing.
                        while (count != 0)
                        {
                            count = ResponseStream.Read(Buff, 0, 1000);
                            Str.Write(Buff, 0, count);
                        }
                    }
                    return BuildDocument(Str);
                }
            }
            catch (XmlException)
            {
                // XML errors pass through untouched so ReadPage can count them separately; any
                // other failure is wrapped as Intermediate.
                throw;
            }
            catch (Exception e)
            {
                throw new RssFeedingException("WebResponseのResponseStreamを読み取り中に障害が発生しました｡", ErrorLevel.Intermediate, e);
            }
        }

        private XmlDocument BuildDocument(Stream Str)
        {
            XmlDocument Result = new XmlDocument();
            var TempStr = Str;
            TempStr.Position = 0;
            int i = 0;
            while (true)
            {
                try
                {
                    Result.Load(TempStr);
                    break;
                }
                catch (XmlException e)
                {
                    if (i > Define.InternalRetryLimit)
                        throw e;
                    TempStr.Position = 0;
                    var stream = new MemoryStream();
                    var sr = new StreamReader(TempStr);
                    var sw = new StreamWriter(stream);
                    var LineNum = 1;
                    while (true)
                    {
                        var Line = sr.ReadLine();
                        if (Line == null)
                            break;
                        if (LineNum == e.LineNumber)
                            Line = Line.Remove(e.LinePosition - 1, 1);
                        // WriteLine rewrites every line ending as Environment.NewLine.
                        sw.WriteLine(Line);
                        LineNum++;
                    }
                    sw.Flush();
                    // Read before the writer closes the stream, because a closed MemoryStream
                    // throws on Length.
                    var Length = stream.Length;
                    sr.Close();
                    sw.Close();
                    // GetBuffer can be longer than the written data, so Length bounds the new
                    // read-only view.
                    TempStr = new MemoryStream(stream.GetBuffer(), 0, (int)Length, false);
                    i++;
                    continue;
                }
            }
            return Result;
        }

        private FeedingLivePrograms BuildList(XmlDocument doc, DateTime GetTime)
        {
            FeedingLivePrograms Result = null;
            var nmgr = new XmlNamespaceManager(doc.NameTable);
            // Registering the prefixes lets XPath address the nico: and media: elements; the plain
            // RSS paths need no manager.
            nmgr.AddNamespace("nico", "http://live.nicovideo.jp/");
            nmgr.AddNamespace("media", "http://search.yahoo.com/mrss/");
            var NodeList = doc.SelectNodes("/rss/channel/nico:total_count", nmgr);
            try
            {
                CurrentProgramCount = int.Parse(NodeList[0].InnerText);
                Result = new FeedingLivePrograms(CurrentProgramCount);
            }
            catch (FormatException)
            {
                // A non-numeric total_count yields -1 rather than failing the page.
                CurrentProgramCount = Define.InvalidValue;
                Result = new FeedingLivePrograms(CurrentProgramCount);
            }
            NodeList = doc.SelectNodes("/rss/channel/item");

            for (int Counter = 0; Counter < NodeList.Count; Counter++)
            {
                Result.Add(BuildProgram(GetTime, NodeList[Counter], nmgr));
            }
            return Result;
        }

        private LiveProgram BuildProgram(DateTime GetTime, XmlNode Node, XmlNamespaceManager nmgr)
        {
            LiveProgram Result = new LiveProgram();
            var station = Result.Station;

            XmlNode TempNode = Node.SelectSingleNode("title");
            Result.Title = TempNode.InnerText;
            TempNode = Node.SelectSingleNode("pubDate");
            Result.StartDateTime = DateTime.Parse(TempNode.InnerText);
            TempNode = Node.SelectSingleNode("guid");
            // Trim strips any leading and trailing 'l' and 'v' characters, e.g. "lv12345" becomes
            // 12345.
            Result.Id = int.Parse(TempNode.InnerText.Trim(new char[] { 'l', 'v' }));
            TempNode = Node.SelectSingleNode("description");
            Result.ShortContent = TempNode.InnerText;
            foreach (XmlNode Cat in Node.SelectNodes("category"))
            {
                if (Cat != null)
                {
                    // The two category texts matched here set IsFace and IsTotsu; every other
                    // category overwrites OfficialTag, so the last one seen wins.
                    if (Cat.InnerText == "顔出し")
                    {
                        Result.IsFace = true;
                        continue;
                    }
                    else if (Cat.InnerText == "凸待ち")
                    {
                        Result.IsTotsu = true;
                        continue;
                    }
                    Result.OfficialTag = Cat.InnerText;
                }
            }
            TempNode = Node.SelectSingleNode("nico:community_name", nmgr);
            station.Name = TempNode.InnerText;
            TempNode = Node.SelectSingleNode("nico:community_id", nmgr);
            station.Id = TempNode.InnerText;
            TempNode = Node.SelectSingleNode("nico:num_res", nmgr);
            Result.CommentCount = int.Parse(TempNode.InnerText);
            TempNode = Node.SelectSingleNode("nico:view", nmgr);
            Result.VisitorCount = int.Parse(TempNode.InnerText);
            TempNode = Node.SelectSingleNode("nico:member_only", nmgr);
            Result.IsMemberOnly = bool.Parse(TempNode.InnerText);
            TempNode = Node.SelectSingleNode("nico:owner_name", nmgr);
            // owner_name is the only optional element; the other fields are read without a null
            // check.
            if (TempNode != null)
                Result.CasterName = TempNode.InnerText;
            else
                Result.CasterName = null;
            TempNode = Node.SelectSingleNode("media:thumbnail", nmgr);
            // The thumbnail URL is taken from the element's first attribute, whatever its name.
            Result.Station.IconUri = new Uri(TempNode.Attributes[0].InnerText);
            Result.CrawlingDateTime = GetTime;
            return Result;
        }

        public void ResetPage(int StartPage)
        {
            // Stores one less because GetResponse pre-increments; e.g. ResetPage(3) stores 2, so
            // the next read fetches page 3.
            CurrentPageCount = StartPage - 1;
            IsResetFirstFeeding_ = true;
        }

        public void ResetPage()
        {
            ResetPage(1);
        }

        /// <summary>
        /// Stays -1 until an empty page is seen, and ResetPage does not clear it.
        /// </summary>
        public int RecentLastPage { get; private set; }
        public int CurrentPageCount { get; private set; }
    }
}
