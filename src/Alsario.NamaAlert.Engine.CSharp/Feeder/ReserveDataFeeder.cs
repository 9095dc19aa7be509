/*
 * Fetches the broadcast timeline for the current or next 30-minute frame from the Niconico Live
 * API and turns its tab-separated rows into LiveProgramSet items. GetReserve asks UriBuilder for
 * successive windows of six entries and downloads each one with GetDocument, which retries failed
 * requests after a delay. It stops at the first window from which Parser yields nothing. Each
 * parsed program is stamped with the time in the server's Date header, or with local time when
 * that header is missing or unreadable. UriBuilder holds the frame start in Unix seconds plus the
 * window position, and Parser maps the column positions of each row to LiveProgram fields.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;
using System.Xml;
using Alsario.NamaAlert.Engine.Feeder.Util;
using Alsario.NamaAlert.Model;

namespace Alsario.NamaAlert.Engine.Feeder {
    static class ReserveDataFeeder {

        /// <summary>
        /// 内部呼出用メソッド
        /// </summary>
        private static void GetDocument(string Uri, out DateTime GetTime, out XmlDocument Document) {
            // Initialised so that both out parameters are assigned even on the path that rethrows.
            GetTime = default(DateTime);
            Document = null;
            // Makes four attempts in total (i = 0 to 3), sleeping between them, and rethrows the
            // last failure. A request can be sent only once, so each attempt makes its own.
            for(int i = 0;; i++) {
                try {
                    WebRequest Request = WebRequest.Create(Uri);
                    using(var Response = Request.GetResponse()) {
                        // The header time is read before the body, so programs are stamped with
                        // the time the server answered.
                        GetTime = GetHeaderTime(Response);
                        using(Stream InputStream = Response.GetResponseStream()) {
                            var Doc = new XmlDocument();
                            Doc.Load(InputStream);
                            Document = Doc;
                        }
                    }
                    break;
                } catch(Exception) {
                    // Any failure, from the network or from XML loading, is retried while i is
                    // below Define.ExternalRetryLimit, with a pause of Define.InternalRetryDelay
                    // between tries.
                    if(i < Define.ExternalRetryLimit) {
                        Thread.Sleep(Define.InternalRetryDelay);
                        continue;
                    }
                    throw;
                }

            }
        }

        public static IList<LiveProgramSet> GetCurrentReserve(out DateTime FrameStart) {
            return GetReserve(false, out FrameStart);
        }

        public static IList<LiveProgramSet> GetNextReserve(out DateTime FrameStart) {
            return GetReserve(true, out FrameStart);
        }

        /// <summary>
        /// 現在（または次の）時間帯に開始する放送を読み込みます。
        /// </summary>
        /// <returns>
        /// 放送番組の情報を取得できなかった場合は、空のリストが返されます。
        /// </returns>
        private static IList<LiveProgramSet> GetReserve(bool IsNext, out DateTime FrameStart) {

            // The builder starts from the current time as rounded by Round; for the next frame it
            // moves forward 30 minutes before any request is made.
            UriBuilder Builder = new UriBuilder(DateTime.Now);
            List<LiveProgramSet> Result = new List<LiveProgramSet>();
            if(IsNext) {
                Builder.MoveNextRow();
            }
            // FrameStart reports the rounded frame start, not the time of the call.
            FrameStart = Builder.Start;
            for(; ;) {
                // The window advances before each request: the first call sets position 1 and
                // later calls add 6, giving windows 1-6, 7-12, 13-18 and so on.
                Builder.NextColumnPosition();
                DateTime GetTime;
                XmlDocument Document;

                // An exception from the final retry propagates out, and programs already collected
                // are discarded.
                GetDocument(Builder.GetUri(), out GetTime, out Document);

                List<LiveProgramSet> List = Parser.Parse(Document, GetTime);
                // An empty parse ends the scan, and this includes a window whose rows were all
                // skipped by the parser, so no later windows are fetched.
                if(List.Count == 0) {
                    break;
                }
                for(int i = 0; i < List.Count; i++) {
                    Result.Add(List[i]);
                }
            }

            return Result;
        }

        private class UriBuilder {

            public UriBuilder(DateTime Start) {
                // UnixStart_ is in seconds, which matches the 1800-second Interval added to get
                // the frame end.
                UnixStart_ = Start.Round().ToUnixTime();
                ReadStart_ = 0;
            }

            public DateTime Start {
                get { return UnixStart_.ToDateTime(); }
                // Setting the start rounds it again and resets the column, so the next window scan
                // begins at position 1.
                set {
                    UnixStart_ = value.Round().ToUnixTime();
                    ReadStart_ = 0;
                }
            }
            public DateTime End {
                get { return (UnixStart_ + Interval).ToDateTime(); }
            }

            // 30分単位
            public void MoveNextRow() {
                Start += Span;
            }

            // 0～100内の開始位置
            public void NextColumnPosition() {
                if(ReadStart_ == 0) {
                    ReadStart_ = 1;
                    return;
                }
                // Steps past the previous window's right bound: right is ReadStart_ + 5, so the
                // next left is ReadStart_ + 6.
                ReadStart_ += BatchReadableCount + 1;
            }

            /// <summary>
            /// 現在の開始時間（行）と開始位置（列）を元にURIを生成、取得します。
            /// </summary>
            public string GetUri() {
                // Position 0 means NextColumnPosition has not been called since construction or a
                // reset, so there is no window to request.
                if(ReadStart_ == 0) {
                    return null;
                }
                // For a frame starting at Unix time T and position 7 this gives start=T,
                // end=T+1800, left=7 and right=12.
                return string.Format(BaseUri, UnixStart_, UnixStart_ + Interval, ReadStart_, ReadStart_ + BatchReadableCount);
            }

            /// <summary>
            /// 列を示すカウント変数を初期値に戻します。
            /// </summary>
            public void ResetColumnPosition() {
                ReadStart_ = 0;
            }

            private const string BaseUri = @"http://live.nicovideo.jp/api/timeline.php?start={0}&end={1}&left={2}&right={3}";
            private long UnixStart_;
            private int ReadStart_;

            private const long RoundParameter = 18000000000L;

            private const int Interval = 1800;
            private const int BatchReadableCount = 5;

            private readonly TimeSpan Span = new TimeSpan(
                0, 30, 0
                );
        }

        /// <summary>
        /// A missing Date header makes Get return null, which DateTime.Parse rejects with
        /// ArgumentNullException; an unparsable header raises FormatException. Both cases fall back
        /// to local time. A value marked GMT is converted to local time by DateTime.Parse.
        /// </summary>
        private static DateTime GetHeaderTime(WebResponse response) {
            DateTime Result;
            Result = default(DateTime);
            try {
                Result = DateTime.Parse(response.Headers.Get("Date"));
            } catch(FormatException) {
                Result = DateTime.Now;
            } catch(ArgumentNullException) {
                Result = DateTime.Now;
            }
            return Result;
        }

        private static class Parser {
            private const string XPath = "tsv";
            private const char RowSplitter = '\n';
            private const char ColumnSplitter = '\t';

            private const int VideoIdIndex = 1;
            private const int StartIndex = 3;
            private const int StatusIndex = 7;
            private const int TitleIndex = 8;
            private const int LiveCodeIndex = 9;
            private const int StationIdIndex = 10;
            private const int StationNameIndex = 11;
            private const int ShortContentIndex = 12;
            private const int OfficialTagIndex = 16;
            private const int FaceIndex = 17;
            private const int TotsuIndex = 18;

            public static List<LiveProgramSet> Parse(XmlDocument Source, DateTime GetTime) {
                List<LiveProgramSet> Result = new List<LiveProgramSet>();

                // Selects the document's tsv element; its text holds one program per
                // newline-separated row.
                string Tsv = Source.SelectSingleNode(XPath).InnerText;

                foreach(string strItem in Tsv.Split(RowSplitter)) {
                    LiveProgramSet Program = BuildProgram(strItem, GetTime);
                    if(Program != null) {
                        Result.Add(Program);
                    }
                }
                return Result;
            }

            private static LiveProgramSet BuildProgram(string Source, DateTime GetTime) {
                // Blank rows, such as the one that follows a trailing newline, are skipped.
                if(Source.Trim().Length == 0) {
                    return null;
                }

                // A row with a non-empty live code needs at least 19 tab-separated columns because
                // index 18 is read; shorter rows throw IndexOutOfRangeException.
                string[] Datas = Source.Split(ColumnSplitter);

                //放送コードがからだったらパスする
                if(Datas[LiveCodeIndex].Trim().Length == 0) {
                    return null;
                }

                LiveProgram Program = new LiveProgram();
                Program.IsReserved = true;
                // Trim strips every leading and trailing 'l' or 'v', so lv123456 becomes 123456
                // before int.Parse; anything left that is not numeric throws FormatException.
                Program.Id = int.Parse(Datas[VideoIdIndex].Trim(new char[] { 'l', 'v' }));
                Program.CrawlingDateTime = GetTime;
                // The start column is parsed as a long and converted with ToDateTime, the same
                // conversion UriBuilder uses for its frame start.
                Program.StartDateTime = long.Parse(Datas[StartIndex]).ToDateTime();
                Program.Title = Datas[TitleIndex];
                Program.Station.Id = Datas[StationIdIndex];
                Program.Station.Name = Datas[StationNameIndex];
                Program.CasterName = null; // 取得できない。
                Program.ShortContent = Datas[ShortContentIndex];
                // Known category codes map to Japanese labels, and any other code is kept exactly
                // as it came.
                switch(Datas[OfficialTagIndex]) {
                    case "common":
                        Program.OfficialTag = "一般(その他)";
                        break;
                    case "politics":
                        Program.OfficialTag = "政治";
                        break;
                    case "animal":
                        Program.OfficialTag = "動物";
                        break;
                    case "cooking":
                        Program.OfficialTag = "料理";
                        break;
                    case "play":
                        Program.OfficialTag = "演奏してみた";
                        break;
                    case "sing":
                        Program.OfficialTag = "歌ってみた";
                        break;
                    case "lecture":
                        Program.OfficialTag = "講座";
                        break;
                    case "live":
                        Program.OfficialTag = "ゲーム実況";
                        break;
                    case "request":
                        Program.OfficialTag = "動画紹介・リクエスト";
                        break;
                    case "R18":
                        Program.OfficialTag = "R18";
                        break;
                    default:
                        Program.OfficialTag = Datas[OfficialTagIndex];
                        break;
                }
                // Each flag is set only on an exact, case-sensitive match with face or totu.
                if(Datas[FaceIndex] == "face") {
                    Program.IsFace = true;
                } else {
                    Program.IsFace = false;
                }
                if(Datas[TotsuIndex] == "totu") {
                    Program.IsTotsu = true;
                } else {
                    Program.IsTotsu = false;
                }
                // Only closed, onair and comingsoon produce a result; a row with any other status
                // is dropped just like a blank row.
                if(Datas[StatusIndex] == "closed") {
                    return new LiveProgramSet(Program, CurrentStatus.Closed);
                } else if(Datas[StatusIndex] == "onair") {
                    return new LiveProgramSet(Program, CurrentStatus.OnAir);
                } else if(Datas[StatusIndex] == "comingsoon") {
                    return new LiveProgramSet(Program, CurrentStatus.CommingSoon);
                }

                return null;
            }
        }
    }
}
