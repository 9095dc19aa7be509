/*
 * Gives a single shared tag store backed by a local database. Initialize must run once first: it
 * makes sure the database file, or at least its directory, exists, creating and setting up the
 * database when needed, and then builds the singleton; GetTagService hands that instance out.
 * AddTags and DeleteTags drop null, blank and over-long tags before calling
 * LocalDatabaseController. The static GetTags(string) separately parses text with Lexer and Parser
 * into at most CasterTagMaxCount caster tags.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using Alsario.NamaAlert.Engine.CommunicationControl;
using Alsario.NamaAlert.Model;

namespace Alsario.NamaAlert.Engine.TagService
{
    /// <summary>
    /// タグサービスを提供するクラスです｡
    /// このクラスはSingletonに作られています｡
    /// </summary>
    public class TagService : IDisposable
	{
        /// <summary>
        /// タグの最大長を指定します｡
        /// </summary>
        private const int TagMaxLength = 20;

        /// <summary>
        /// キャスターのタグの最大数を指定します｡
        /// </summary>
        private const int CasterTagMaxCount = 2;

        /// <summary>
        /// Set once by Initialize and returned by GetTagService.
        /// </summary>
        private static TagService SingletonObject;

        private static bool IsInitialized=false;

        private static bool IsStarted=false;

        private static StringInfo info;

        private LocalDatabaseController LocalController;

		/// <summary>
		/// タグサービスを初期化します｡
		/// </summary>
		public static void Initialize(string LocalDatabaseFilePath, string keySeed, string applicationId)
		{
            // Later calls are ignored, even with a different path or key.
            if (!IsInitialized)
            {
                string path = PathCheck(LocalDatabaseFilePath);
                SingletonObject = new TagService(path, new TimeSpan(0, 5, 0), new TimeSpan(0, 30, 0), keySeed, applicationId);
                IsInitialized = true;
            }
		}

        /// <summary>
        /// Returns the path once a file, or a newly made directory, exists; throws IOException for
        /// null or when creation fails.
        /// </summary>
        private static string PathCheck(string localDatabaseFilePath)
        {
            if (localDatabaseFilePath != null)
            {
                FileInfo fi = new FileInfo(localDatabaseFilePath);
                // Refresh loads the file's current state before Exists is read.
                fi.Refresh();
                if (fi.Exists)
                {
                    return localDatabaseFilePath;
                }

                fi.Directory.Refresh();

                // When the directory is missing, only the directory is created here; no empty file
                // is made before CreateDatabase.
                if (!fi.Directory.Exists)
                {
                    try
                    {
                        fi.Directory.Create();
                    }
                    catch
                    {
                        // Any failure is rethrown as IOException and the cause is not kept.
                        throw new IOException("ディレクトリを作成できません");
                    }
                }
                else
                {
                    try
                    {
                        // The returned stream is disposed at once so that the file is not held
                        // open.
                        fi.Create().Dispose();
                    }
                    catch
                    {
                        throw new IOException("ファイルを作成できません");
                    }

                }

                // Reached only after a directory or an empty file was just created; an existing
                // file returns early and is not set up again.
                LocalDatabaseController.CreateDatabase(localDatabaseFilePath, true);

                return localDatabaseFilePath;
            }
            throw new IOException("FilePathjがNullです｡");
        }

        /// <summary>
        /// タグサービスを提供するためのインスタンスを返します｡
        /// Initializeメソッドを一度も実行していない場合は､
        /// IOExceptionが発生します｡
        /// </summary>
        /// <returns>タグサービスのインスタンス</returns>
        public static TagService GetTagService()
        {
            // Calling before Initialize throws IOException with no message.
            if (!IsInitialized)
            {
                throw new IOException();
            }
            Trace.Assert(SingletonObject!=null);

            if(!IsStarted)
            {
                IsStarted = true;
            }
            return SingletonObject;
        }

        private TagService(string localDatabaseFilePath, TimeSpan communicationInterval
            ,TimeSpan errorInterval,string keySeed, string applicationId)
        {
            LocalController = new LocalDatabaseController(localDatabaseFilePath);
            info = new StringInfo();
        }

       


        public event EventHandler<TagsChangedEventArgs> TagChanged
        {
            add { }
            remove { }
        }

        /// <summary>
        /// タグを取得します
        /// </summary>
        /// <param name="StationId">放送局IDを指定します</param>
        /// <param name="Caster">キャスター名を指定します</param>
        /// <returns>条件に一致するタグのリスト</returns>
        public IList<TagModel> GetTags(string stationId, string caster)
        {
            return this.LocalController.GetTag(stationId, caster); 
        }

        /// <summary>
        /// タグを削除します
        /// </summary>
        /// <param name="StationId">削除するタグの放送局IDを指定します</param>
        /// <param name="Caster">削除するタグのキャスター名を削除します</param>
        /// <param name="Tags">削除するタグのリストを指定します</param>
        public void DeleteTags(string stationId, string caster, IList<TagModel> tags)
        {
            // Skips the database call when no tag survives filtering.
            IList<TagModel> filtered = this.Filter(tags);
            if (filtered.Count != 0)
            {
                this.LocalController.Delete(stationId, caster, filtered);
            }
        }

        /// <summary>
        /// タグを追加します
        /// </summary>
        /// <param name="stationId">追加するタグの放送局IDを指定します</param>
        /// <param name="caster">追加するタグのキャスター名を指定します</param>
        /// <param name="tags">追加するタグのリストを指定します</param>
        public void AddTags(string stationId, string caster, IList<TagModel> tags)
        {
            IList<TagModel> filtered = this.Filter(tags);
            if (filtered.Count != 0)
            {
                this.LocalController.Add(stationId, caster, filtered);
            }
        }

        /// <summary>
        /// Reads Tag elements from the parser until EOF and keeps each one whose value is at most
        /// TagMaxLength long and not blank, marked as TagKind.Caster.
        /// </summary>
        public static IList<TagModel> GetTags(string source)
        {
            Lexer lexer = new Lexer(source);

            Parser parser = new Parser(lexer);

            ParseElement element = null;

            List<TagModel> tmList = new List<TagModel>();


            while ((element = parser.GetElement()).Type != ParseElementType.EOF)
            {
                // Length is checked on the untrimmed value, so surrounding spaces count toward the
                // limit of 20.
                if (element.Type == ParseElementType.Tag
                    && (element.Value.Length <= TagMaxLength)
                    && (element.Value.Trim().Length!=0))
                {
                    tmList.Add(new TagModel(element.Value, TagKind.Caster));
                    // Stops at CasterTagMaxCount; for example, tags "a", "  ", "b", "c" yield only
                    // "a" and "b".
                    if (tmList.Count >= CasterTagMaxCount) { break; }
                }
            }

            return tmList;
        }

        /// <summary>
        /// Returns a new list; for example, "abc", "   ", a null value and a 21-character tag leave
        /// only "abc". A null or empty input returns an empty list.
        /// </summary>
        private IList<TagModel> Filter(IList<TagModel> tags)
        {
            if (tags == null || tags.Count == 0)
            {
                return new List<TagModel>();
            }

            return tags.Where(tmp => tmp.Value != null 
                && (tmp.Value.Length <= TagMaxLength)
                && (tmp.Value.Trim().Length!=0)
                ).ToList();
        }

        public void Dispose()
        {
            this.LocalController.Dispose();
        }
    }
}
