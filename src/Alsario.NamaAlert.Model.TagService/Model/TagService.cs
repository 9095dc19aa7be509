/*
 * Provides one shared entry point to tag storage. Initialize builds a single TagService that holds
 * a local database controller and a ServerCommunicator. GetTagService returns that instance and
 * starts the server loops on its first call, so Initialize must run first. Reads come from the
 * local database while a server query is queued. Adds and deletes pass through Filter and then go
 * to both the server queue and the local database. The static GetTags(string) extracts up to two
 * caster tags from text through Lexer and Parser.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using Alsario.NamaAlert.CommunicationControl;

using System.Globalization; //Stringinfo
using System.IO;                //IOException CreateDirectory File.Create

namespace Alsario.NamaAlert.Model{
    /// <summary>
    /// タグサーバとの通信を制御する窓口を提供するクラス
    /// </summary>
    public class TagService : IDisposable
    {
        /*Fields*/
        /// <summary>
        /// タグの最大許容文字
        /// </summary>
        private const int TagMaxLength = 20;

        /// <summary>
        /// 制作社かぶりタグ処理のMaxCounter
        /// </summary>
        private const int CasterTagMaxCount = 2;




        //セキュリティーによって実行前にコンストラクタが走る
        private static TagService SingletonObject;
        /// <summary>
        /// Set only after construction succeeds, so a failed Initialize can be called again.
        /// </summary>
        private static bool IsInitialized = false;
        /// <summary>
        /// Guards Start, so the server timers are started only once, on the first GetTagService
        /// call.
        /// </summary>
        private static bool IsStarted = false;

        //text Get
        private static StringInfo info;


        //field
        private LocalDatabaseController LocalController;
        private ServerCommunicator ServerController;





        /// <summary>
        /// 実行開始前に実装する初期化です。
        /// </summary>
        /// <param name="LocalDataBaseFilePath">ローカルデータベースのファイルパス</param>
        /// <param name="CommunicationInterval">サーバ側との通信間隔</param>
        /// <param name="ErrorInterval">エラー発生時間隔</param>
        /// <param name="KeySeed">サーバにおくる署名のシード</param>
        /// <param name="ApplicationId">アプリケーションID</param>
        /// <remarks>一回目しか動作しません。二回目以降はなにもしません。</remarks>
        public static void Initialize(string LocalDataBaseFilePath,
            TimeSpan CommunicationInterval, TimeSpan ErrorInterval,
            string KeySeed, string ApplicationId)
        {
            //一回目しか動作しません｡
            if (!IsInitialized)
            {
                // Validates or creates the database file before anything else is built. It throws
                // IOException on a null path or when creation fails.
                string path = PathCheck(LocalDataBaseFilePath);
                SingletonObject = new TagService(path,
                    CommunicationInterval, ErrorInterval,
                    KeySeed, ApplicationId);
                // Later calls do nothing, even when they pass different arguments.
                IsInitialized = true;
            }
        }

        /// <summary>
        /// パスの検証/作成を行います。　
        /// </summary>
        /// <param name="LocalDataBaseFilePath">ローカルファイルパス</param>
        /// <returns>検証終了後の、ローカルファイルパス</returns>
        /// <remarks>
        /// あるとき、引数をそのまま返します。
        /// ないとき、ファイルを作成し、引数をそのまま返します。
        /// </remarks>
        private static string PathCheck(string LocalDataBaseFilePath)
        {

            if (LocalDataBaseFilePath != null)
            {
                FileInfo info = new FileInfo(LocalDataBaseFilePath);

                //存在するなら，そのまま返す
                info.Refresh();
                // An existing file is returned as it is, with no database setup.
                if (info.Exists)
                {
                    return LocalDataBaseFilePath;
                }

                //フォルダがないなら作る
                info.Directory.Refresh();
                // Exactly one branch runs: a missing directory is created, or, when the directory
                // exists, an empty file is created and its stream disposed at once.
                if (!info.Directory.Exists)
                {
                    try
                    {
                        info.Directory.Create();
                    }
                    catch
                    {
                        // Any exception from Create is replaced by an IOException with a fixed
                        // message, and the original exception is not kept.
                        throw new IOException("ディレクトリを作成できません");
                    }
                }
                else
                {
                    //作る
                    try
                    {
                        
                        info.Create().Dispose();
                        
                    }
                    catch{
                        throw new IOException("ファイルを作成できません");
                    }
                }

                //新規作成したファイルにデータベースの内容を追加
                LocalDatabaseController.CreateDatabase(LocalDataBaseFilePath, true);

                // This point is reached only for a path that did not exist, after CreateDatabase
                // has run on it with true.
                return LocalDataBaseFilePath;
            }
            else
            {
                throw new IOException("FilePathjがNullです｡");
            }

        }


        /// <summary>
        /// TagServiceを取得する
        /// </summary>
        /// <returns>TagService</returns>
        /// <remarks>
        /// 初めにもどります｡
        /// 何度だしても、同じものを返します。
        /// </remarks>
        public static TagService GetTagService()
        {
            //初期化が済んでいるか確認
            if (!IsInitialized) { throw new IOException(); }

            //Assertion Failed
            Trace.Assert(SingletonObject != null);

            if (!IsStarted)
            {
                    // The first call after Initialize starts both server timers; later calls only
                    // return the instance.
                    SingletonObject.ServerController.Start();
                    IsStarted = true;
            }
            return SingletonObject;
        }


        /// <summary>
        /// private constructor
        /// </summary>
        /// <param name="LocalDataBaseFilePath">ローカルデータベースのファイルパス</param>
        /// <param name="CommunicationInterval">サーバ側との通信間隔</param>
        /// <param name="ErrorInterval">エラー発生時間隔</param>
        /// <param name="KeySeed">サーバにおくる署名のシード</param>
        /// <param name="ApplicationId">アプリケーションID</param>
        private TagService(string LocalDataBaseFilePath,
            TimeSpan CommunicationInterval, TimeSpan ErrorInterval,
            string KeySeed, string ApplicationId)
        {
            //ローカルデータベース
            //ローカルクラスの初期化に入る処理！
            LocalController = new LocalDatabaseController(LocalDataBaseFilePath);


            //string info
            info = new StringInfo();


            //サーバとの通信
            ServerController = new ServerCommunicator(
                ApplicationId, KeySeed, CommunicationInterval, ErrorInterval);
        }



        //バインド先に送出されるイベント

        //server accessor
        
        //タグが変更されたときに送出
        public event EventHandler<TagsChangedEventArgs> TagChanged 
        {
            // Subscriptions are stored on the communicator, so handlers run when it raises the
            // event after a server reply.
            add    {   ServerController.TagChanged += value; }
            remove {   ServerController.TagChanged -= value;   }
        }

        /// <summary>
        /// 局IDと出演者から指定されたタグをリストで返す。
        /// </summary>
        /// <param name="StationId">局ID</param>
        /// <param name="Caster">出演者</param>
        /// <returns>タグの種類と値のリスト</returns>
        /// <remarks>サーバに同タグの要求を出します。</remarks>
        public IList<TagKind> GetTags(string StationId, string Caster)
        {
            // The server request is only queued. The returned list comes straight from the local
            // database, and newer server tags arrive later through TagChanged.
            ServerController.Get(StationId, Caster);
            return LocalController.GetTag(StationId, Caster);
        }

        /// <summary>
        /// 局IDと出演者から指定されたタグを削除する。
        /// </summary>
        /// <param name="StationId">局ID</param>
        /// <param name="Caster">出演者</param>
        /// <param name="Tags">削除する対象のタグリストです</param>
        /// <remarks>サーバに同タグの削除を要求します。</remarks>
        public void DeleteTags(string StationId, string Caster,IList<TagKind>Tags)
        {
            //引数の正当性検査
            IList<TagKind> tags = Filter(Tags);

            //checking
            if (tags.Count != 0)
            {
                //もし，要求するタグが入っている場合
                //サーバとローカルに削除を要求
                ServerController.Delete(StationId, Caster, tags);
                // Both stores receive the same filtered list, and nothing is sent when every tag
                // was filtered out.
                LocalController.Delete(StationId, Caster, tags);
            }
        }

        /// <summary>
        /// 局IDと出演者から指定されたタグを追加する。
        /// </summary>
        /// <param name="StationId">局ID</param>
        /// <param name="Caster">出演者</param>
        /// <param name="Tags">追加する</param>
        /// <remarks>サーバに同タグの追加を要求します。</remarks>
        public void AddTags(string StationID, string Caster, IList<TagKind>Tags)
        {
            // Same filtering as DeleteTags. The communicator further keeps only User tags, while
            // the local controller receives the filtered list unchanged.
            IList<TagKind> tags = Filter(Tags);
            //checking
            if (tags.Count != 0)
            {
                //もし，要求するタグが入っている場合
                //サーバとローカルに追加を要求
                ServerController.Add(StationID, Caster, tags);
                LocalController.Add(StationID, Caster, tags);
            }
        }

        //static

        /// <summary>
        /// テキスト本文から出演者コードを返します。
        /// </summary>
        /// <param name="Source">テキスト本文</param>
        /// <returns>抽出した出演者コード</returns>
        /// <remarks>
        /// 条件は次の通り
        /// 1)コードの長さが制限値内に収まっていること
        /// 2)空白ではないこと
        /// 3)上限２つまで
        /// </remarks>
        public static IList<TagKind> GetTags(string Source)
        {
            //レクサ
            Lexer lex = new Lexer(Source);
            //パーサ
            Parser parser = new Parser(lex);
            
            //ゲットエレメント結果
            ParseElement elem = null;



            //return tag
            List<TagKind> ret = new List<TagKind>();

            // Reads elements until EOF; Irregular, Sentence and LineBreak elements are skipped.
            while ((elem = parser.GetElement()).Type != ParseElementType.EOF)
            {
                // Only Tag elements of at most TagMaxLength (20) characters that are not blank are
                // kept. For example, elements Tag "a", Tag "", Tag "b", Tag "c" yield a and b.
                if ((elem.Type == ParseElementType.Tag)
                    && elem.Value.Length <= TagMaxLength
                    && (elem.Value.Trim().Length != 0))
                {
                    ret.Add(new TagKind(elem.Value, TagType.Caster));
                    
                    //MAX Counter
                    if (ret.Count >= CasterTagMaxCount)
                    {
                        // Stops at CasterTagMaxCount (2), so later tags in the source are never
                        // parsed.
                        break;
                    }
                }
            }//while

            // Text without qualifying tags gives an empty list, never null.
            return ret;
        }


        /// <summary>
        /// 文字列長さの検証/無効なコードの除去
        /// </summary>
        /// <param name="Tags"></param>
        /// <returns></returns>
        private IList<TagKind> Filter(IList<TagKind> Tags)
        {
            // A null or empty input gives a new empty list, so callers can test Count without a
            // null check. For example, the values "abc", "   " and a 21-character string leave
            // only "abc".
            if (Tags == null || Tags.Count == 0) {return new List<TagKind>(); }

            // At most TagMaxLength characters, the same limit as GetTags(string).
            return (from tmp in Tags
                    where (tmp.Value != null)
                    && (tmp.Value.Length <= TagMaxLength)
                    && (tmp.Value.Trim().Length != 0)
                     select tmp).ToList<TagKind>();
        }


        /// <summary>
        /// ローカルデータベースとの接続を終了するためのインターフェイスメソッドです
        /// </summary>
        public void Dispose()
        {
            // Closes the local database first, then stops the timers and aborts the server
            // clients.
            LocalController.Dispose();
            ServerController.Dispose();
        }
    }
}
