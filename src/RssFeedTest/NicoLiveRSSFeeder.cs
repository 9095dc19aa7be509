/*
 * Pages through a numbered RSS listing, one page per NextPage call, and turns each item node into
 * a FeedData exposed through Current. CurrentPage counts up from the point set by Reset. An empty
 * page stops paging and, unless nothing has been read since the reset, records the page before it
 * as RecentLastPage. SetMaxLastPage reads from page 1 until that happens. When parsing a page
 * throws XmlException, the page is downloaded again and repaired line by line.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

using System.Xml;
using System.IO;
using System.Net;


namespace RssFeedTest
{
    public class NicoLiveRSSFeeder
    {
        /// <summary>
        /// The {0} slot takes the page number from NextPage.
        /// </summary>
        private const string BaseUri = "http://live.nicovideo.jp/recent/rss?tab=&sort=&p={0}";


        /// <summary>
        /// Shared by every instance and incremented on each NextPage call; LiveNotificator prints
        /// its averages.
        /// </summary>
        public static readonly PageCounter Counter = new PageCounter();


        /// <summary>
        /// Null before the first page, after an empty page and after Reset; Current returns null
        /// then.
        /// </summary>
        List<FeedData> DataList;

        /// <summary>
        /// True from construction or Reset until a page with items is read, so an empty first page
        /// leaves RecentLastPage unchanged.
        /// </summary>
        bool IsResetted ;

        public NicoLiveRSSFeeder()
        {
            CurrentPage = 0;
            DataList = null;
            RecentLastPage = 0;
            IsResetted = true;
        }

        public bool NextPage()
        {
            // Counted before the request, so pages that fail to load are counted too.
            Counter.InclimentCount();

            XmlReader reader = null;
            try
            {
                // Pre-increment: after Reset(), CurrentPage is 0 and page 1 is requested, and the
                // number advances even if the load throws.
                reader = XmlReader.Create(string.Format(BaseUri, ++CurrentPage));

                XmlDocument doc = new XmlDocument();
                try
                {
                    Console.WriteLine("****RssFeeder**** Page:{0}", CurrentPage);
                    //ネット回線切断により失敗する場合あり
                    doc.Load(reader);
                    reader.Close();
                    Console.WriteLine("****RssFeeder**** ReadCompleted.");
                }
                catch (XmlException)
                {
                    // Only XmlException falls back here. The retry fetches the same page number,
                    // and other exceptions leave NextPage through the finally.
                    doc = AlternativeRead(string.Format(BaseUri, CurrentPage));
                    Console.WriteLine("****RssFeeder**** Error occured then Alternative read.");
                }

                // Binds the prefixes used in XPath queries; the manager is passed on to each
                // FeedData.
                XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
                ns.AddNamespace("nico", "nicolive");
                ns.AddNamespace("media", "media");

                /*
                代表的なnicoLiveRSSの要素

                  - channel
                        - item *
                                - guid
                                - pubDate
                                - title
                                - description
                                - link
                                - @nico:commnity_type
                                - @nico:nicolive_type
                                - media:thumbnail
                */

                XmlNodeList itemNodes = doc.SelectNodes("/rss/channel/item");

                // An empty page ends paging. Example: after Reset(), pages 1 to 3 have items and
                // page 4 is empty, so RecentLastPage becomes 3 and false is returned.
                if (itemNodes.Count == 0)
                {
                    DataList = null;

                    //MaxがこれならMaxがとなり、	ないならMaxが１つマイナスになる。
                    if (!IsResetted)
                    {
                        RecentLastPage = CurrentPage - 1;
                    }
                    return false;
                }

                IsResetted = false;

                DataList = new List<FeedData>();

                foreach (XmlNode node in itemNodes)
                {
                    // One FeedData per item node, in document order, in a new list that replaces
                    // the previous page's list.
                    DataList.Add(new FeedData(node, ns));
                }
                return true;
            }
            finally
            {
                if (reader != null)
                {
                    reader.Close();
                }
            }
        }

        /// <summary>
        /// 最初のページから全ページを読み込み、最後のページ番号を取得する
        /// </summary>
        /// <returns></returns>
        public int SetMaxLastPage()
        {
            // Requests one page more than there are non-empty pages. If page 1 is empty, the
            // earlier RecentLastPage is returned.
            this.Reset();
            while (this.NextPage()) ;
            return RecentLastPage;
        }

        public int CurrentPage { get; private set; }

        /// <summary>
        /// この値より大きい場合はLiveがなくなっていることを示す。
        /// </summary>
        public int RecentLastPage { get; private set; }



        /// <summary>
        /// Makes a new read-only wrapper on each get; a wrapper taken earlier keeps showing its own
        /// page, since NextPage replaces the list.
        /// </summary>
        public ReadOnlyCollection<FeedData> Current
        {
            get
            {
                if (DataList == null)
                {
                    return null;
                }
                else
                {
                    return new ReadOnlyCollection<FeedData>(DataList);
                }
            }
        }

        #region IFeeder メンバ

        public void Reset()
        {
            Reset(1);
        }

        /// <summary>
        /// CurrentPage is set one lower because NextPage increments first, so Reset(5) makes the
        /// next request page 5. RecentLastPage is left as it is.
        /// </summary>
        public void Reset(int StartPage)
        {
            if (StartPage < 1)
            {
                throw new ArgumentOutOfRangeException("StartPage");
            }
            IsResetted = true;
            CurrentPage = StartPage - 1;
            DataList = null;
        }

        #endregion



        #region Xml読み取り代替メソッド

        /// <summary>
        /// ページを行単位で読み直し、重複したXML宣言・終了タグを取り除いてから読み込む
        /// </summary>
        /// <param name="Uri"></param>
        /// <returns></returns>
        static XmlDocument AlternativeRead(string Uri)
        {
            // Downloads the same page again as plain text and rewrites it into memory before
            // parsing.
            WebRequest request = WebRequest.Create(Uri);
            WebResponse response = request.GetResponse();
            Stream strm = response.GetResponseStream();
            StreamReader sr = new StreamReader(strm);


            MemoryStream mem = new MemoryStream();
            StreamWriter mwr = new StreamWriter(mem);
            try
            {
                string line = null;
                // c counts lines read; the first line is written unchanged.
                int c = 0;
                while (c < int.MaxValue)
                {
                    line = sr.ReadLine();
                    // At end of input, one closing channel and rss pair is written, the writer is
                    // flushed and the stream is rewound for Load.
                    if (line == null)
                    {
                        mwr.WriteLine("</channel>");
                        mwr.WriteLine("</rss>");
                        mwr.Flush();
                        mem.Position = 0;
                        break;
                    }
                    // From the second line on, declarations and closing tags are removed. From the
                    // third line on, the combined opening rss and channel tag is removed too.
                    // Matches are exact strings, so differently spaced variants are kept.
                    if (c > 0)
                    {

                        line = line.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                        line = line.Replace("</rss>", "");
                        line = line.Replace("</channel>", "");
                        if (c > 1)
                        {
                            line = line.Replace("<rss version=\"2.0\"><channel>", "");

                        }
                    }



                    mwr.WriteLine(line);
                    c++;

                }

                XmlDocument ret = new XmlDocument();
                // With no resolver, Load fetches no external DTDs or entities.
                ret.XmlResolver = null;
                ret.Load(mem);
                return ret;
            }
            finally
            {
                // Closing the StreamWriter also closes the MemoryStream, which Load has already
                // read.
                response.Close();
                sr.Close();
                mwr.Close();
            }

        }

        #endregion
    }
}
