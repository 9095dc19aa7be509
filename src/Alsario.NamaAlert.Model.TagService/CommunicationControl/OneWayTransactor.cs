/*
 * Collects pending user-tag additions and deletions per station and caster, then turns them into
 * server parameters in a single drain. Add and Delete both go through Regist, which appends
 * qualifying tag values to the Add or Delete list of that pair's Lists entry under SyncRoot.
 * GetParameters takes the same lock, passes each entry to EachProcess and then clears the
 * dictionary. Every queued value is therefore either sent or dropped in that one call. EachProcess
 * picks add, delete or modify parameters from the two list lengths and caps how many values each
 * kind carries.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Alsario.NamaAlert.Model;
using TagServer = Alsario.NamaAlert.Model.TagServer;

namespace Alsario.NamaAlert.CommunicationControl
{
    /// <summary>
    /// サーバへの一方通行のトランザクションを管理する。
    /// </summary>
    internal class OneWayTransactor
    {
        /// <summary>
        /// 内部管理クラス
        /// </summary>
        private class Lists
        {
            /// <summary>
            /// Values queued for addition, kept in call order; the same value can appear more than
            /// once.
            /// </summary>
            public List<string> Add;
            /// <summary>
            /// Values queued for deletion, kept in call order; EachProcess pairs them by position
            /// with Add.
            /// </summary>
            public List<string> Delete;

            public Lists()
            {
                Add = new List<string>(ListDefaultCapacity);
                Delete = new List<string>(ListDefaultCapacity);
            }
        }

        /// <summary>
        /// リクエストの種類
        /// </summary>
        private enum RequestKind
        {
            Add = 1,
            Delete = 2
        }




        //constant Field
        //1回あたりのめやす
        private const int AddModifyMaxCount = 3;
        //1回あたりのめやす
        private const int DeleteMaxCount = 1;
        /// <summary>
        /// This is only the initial capacity of both lists; they grow past it as needed.
        /// </summary>
        private const int ListDefaultCapacity = 5;

        //field
        //Lists
        private Dictionary<LiveInfo, Lists> Dict;
        //sync object
        private object SyncRoot;


        public OneWayTransactor()
        {
            //Initialize
            Dict = new Dictionary<LiveInfo, Lists>();
            SyncRoot = new object();
        }



        /// <summary>
        /// リストにあるタグを追加する予定に登録する。
        /// </summary>
        /// <param name="StationId">局ID</param>
        /// <param name="Caster">出演者</param>
        /// <param name="Tags">タグリスト</param>
        public void Add(string StationId, string Caster, IList<TagKind> Tags)
        {
            Regist(StationId, Caster, RequestKind.Add, Tags);
        }

        /// <summary>
        /// リストにあるタグを削除する予定に登録する。
        /// </summary>
        /// <param name="StationId">局ID</param>
        /// <param name="Caster">出演者</param>
        /// <param name="Tags">タグリスト</param>
        public void Delete(string StationId, string Caster, IList<TagKind> Tags)
        {
            Regist(StationId, Caster, RequestKind.Delete, Tags);
        }

        /// <summary>
        /// 実際に登録する
        /// </summary>
        /// <param name="StationId">局ID</param>
        /// <param name="Caster">出演者</param>
        /// <param name="Kind">リクエストの種類です</param>
        /// <param name="Tags">タグリスト</param>
        private void Regist(string StationId, string Caster,RequestKind Kind,IList<TagKind> Tags)
        {
            //checking
            if (StationId == null || Caster == null || Tags == null || Tags.Count == 0)
            {
                // A null station, caster or tag list, or an empty list, queues nothing and creates
                // no dictionary entry.
                return;
            }
            //thread safe
            lock (SyncRoot)
            {
                LiveInfo info = new LiveInfo(StationId, Caster);
                // The first request for a pair creates its Lists entry and later requests reuse
                // it. Adds and deletes for the same pair therefore accumulate together until the
                // next drain.
                if (!Dict.ContainsKey(info))
                {
                    //if Not exist
                    Dict.Add(info, new Lists());
                }
                Lists list = Dict[info];

                //comparer
                foreach (TagKind tag in Tags)
                {
                    //からのtag,userタグではないものを除く
                    if (tag != null && tag.Value.Trim().Length!=0 && tag.Type==TagType.User)
                    {
                        // Only non-null tags of type User with a non-blank value reach this
                        // switch; caster and other tag types are skipped without notice.
                        switch (Kind)
                        {
                            case RequestKind.Add:
                                //add側のListに登録
                                list.Add.Add(tag.Value);
                                break;
                            case RequestKind.Delete:
                                //delete側のListに登録
                                list.Delete.Add(tag.Value);
                                break;
                        }//switch
                    }//if
                }//foreach

            }//lock 
        }
        

        /// <summary>
        /// 登録されたすべてのエントリーからAPI引数を作成し渡す
        /// </summary>
        /// <returns>クライアントAPI引数</returns>
        public ParametersCollection GetParameters()
        {
            //サーバーに問い合わせる引数のコレクションを新規作成
            ParametersCollection Ret = new ParametersCollection();

            lock (SyncRoot)
            {
                foreach (KeyValuePair<LiveInfo, Lists> element in Dict)
                {
                    // Each pair is converted on its own, and the parameters for all pairs collect
                    // in the same Ret.
                    EachProcess(element.Key, element.Value, Ret);
                }

                //初期化
                Dict.Clear();
            }//lock

            return Ret;
        }


        /// <summary>
        /// 一つの大きい要素に対しての処理
        /// </summary>
        /// <param name="liveInfo">局ID，出演者コード</param>
        /// <param name="lists">追加するコード，削除するコード</param>
        /// <param name="Ret">引数コレクション</param>
        private void EachProcess(LiveInfo liveInfo, Lists lists, ParametersCollection Ret)
        {
            //もし，どちらの予定もないなら何もしない。
            if (lists.Add.Count == 0 && lists.Delete.Count == 0)
            {
                //なにもしない）
                return;
            }


            // Each of these stays null unless its branch builds it, and only the non-null ones are
            // registered at the end.
            TagServer.AddDeleteParamerter add = null;
            TagServer.AddDeleteParamerter delete = null;
            TagServer.ModifyParameter modify = null;

            //add側が総数0ならばdelete側だけの処理
            if (lists.Add.Count==0&&lists.Delete.Count != 0)
            {
                /* delete only*/

                //add delete
                delete = new TagServer.AddDeleteParamerter();
                // Delete only: just the first queued value is sent. For example, Delete [x, y]
                // sends x, and y is gone once GetParameters clears the dictionary.
                delete.StationId = liveInfo.StationId;
                delete.Caster = liveInfo.Caster;
                delete.TagValue = new TagServer.ArrayOfString();
                //１件のみ
                delete.TagValue.Add(lists.Delete[0]);
            }
            else if(lists.Add.Count!=0 && lists.Delete.Count==0)
            {
                /* Add only*/

                //add delete;
                add = new TagServer.AddDeleteParamerter();
                add.StationId = liveInfo.StationId;
                add.Caster = liveInfo.Caster;
                add.TagValue = new TagServer.ArrayOfString();


                // Add only: at most AddModifyMaxCount (3) values are sent, so Add [a, b, c, d]
                // sends a, b and c.
                for (int i = 0; i < lists.Add.Count; i++)
                {
                    //リミットをチェック
                    if (i >= AddModifyMaxCount) { break; }

                    add.TagValue.Add(lists.Add[i]);
                }//for
            }
            else
            {
                //引き算します
                int difference = lists.Delete.Count - lists.Add.Count;


                // Both lists are non-empty here. Values are paired by position into ModifyFrom and
                // ModifyTo, and the sign of difference decides what happens to the surplus on the
                // longer side.
                modify = new TagServer.ModifyParameter();
                modify.StationId = liveInfo.StationId;
                modify.Caster = liveInfo.Caster;
                List<TagServer.ModifyPair> pairList = new List<TagServer.ModifyPair>();
                TagServer.ModifyPair pair = null;

                //一緒である
                if (difference == 0)
                {
                    // Equal lengths give up to three pairs. For example, Delete [x, y] and Add [a,
                    // b] give x to a and y to b.
                    for (int i = 0; i < lists.Add.Count; i++)
                    {
                        //リミットチェック
                        if (i >= AddModifyMaxCount) { break; }

                        pair = new TagServer.ModifyPair();
                        pair.ModifyFrom = lists.Delete[i];
                        pair.ModifyTo = lists.Add[i];
                        pairList.Add(pair);

                    }//for
                    //移し替える
                    modify.Tags = pairList.ToArray();
                }
                //消す方が大きい
                else if(difference > 0)
                {
                    //リストカウントで修正
                    int index;
                    

                    //変更する分を作成
                    for (index = 0; index < lists.Add.Count; index++)
                    {
                        //リミットチェック
                        if (index >= AddModifyMaxCount) { break; }

                        pair = new TagServer.ModifyPair();
                        pair.ModifyFrom = lists.Delete[index];
                        pair.ModifyTo = lists.Add[index];
                        pairList.Add(pair);

                    }//for
                    //移し替える
                    modify.Tags = pairList.ToArray();


                    //取り出す方が多い場合のループ
                    
                    int pairCount = lists.Add.Count > AddModifyMaxCount ? AddModifyMaxCount : lists.Add.Count;


                    //classに変更分は移し替えた

                    //削除する分を作成
                    delete = new TagServer.AddDeleteParamerter();
                    delete.StationId = liveInfo.StationId;
                    delete.Caster = liveInfo.Caster;
                    delete.TagValue = new TagServer.ArrayOfString();
                    // More deletes than adds: pairCount is min(Add.Count, 3), and exactly one
                    // extra value, Delete[pairCount], is deleted. The index is in range because
                    // pairCount is at most Add.Count, which is below Delete.Count. For example,
                    // Delete [x, y, z] and Add [a] give x to a plus a delete of y.
                    delete.TagValue.Add(lists.Delete[pairCount]);
                }
                //追加する方が大きい
                else
                {
                    // More adds than deletes: pairs use the first min(Delete.Count, 3) deletes,
                    // and the remaining adds continue from that index.
                    int index;
                    
                    //変更する分を作成
                    for (index = 0; index < lists.Delete.Count; index++)
                    {
                        //リミットチェック
                        if (index >= AddModifyMaxCount) { break; }

                        pair = new TagServer.ModifyPair();
                        pair.ModifyFrom = lists.Delete[index];
                        pair.ModifyTo = lists.Add[index];
                        pairList.Add(pair);

                    }//for
                    //移し替える
                    modify.Tags = pairList.ToArray();

                    //削除する方の最大値を求める
                    int current = lists.Delete.Count > AddModifyMaxCount ? AddModifyMaxCount : lists.Delete.Count;
                    //どこで止めるか
                    int end = current + AddModifyMaxCount;

                    //追加する分を作成
                    add = new TagServer.AddDeleteParamerter();
                    add.StationId = liveInfo.StationId;
                    add.Caster = liveInfo.Caster;
                    add.TagValue = new TagServer.ArrayOfString();

                    //足し算する分を作成
                    for (int i = current; i < lists.Add.Count; i++)
                    {
                        // end allows up to three values past current. For example, Delete [x] and
                        // Add [a, b, c, d, e, f] give x to a, current 1 and end 4, so b, c and d
                        // are added. At least one value is always added, because Add.Count exceeds
                        // Delete.Count and so exceeds current.
                        if (i >= end) { break; }
                        add.TagValue.Add(lists.Add[i]);
                    }//for


                }
            }

            //added to collection
            if (delete != null)
            {
                // Registration order is delete, add, modify. ServerCommunicator reads the three
                // kinds back through separate getters.
                Ret.RegistDeleteParameter(delete);
            }
            if (add != null)
            {
                Ret.RegistAddParameter(add);
            }
            if (modify != null)
            {
                Ret.RegistModifyParameter(modify);
            }

        }






    }
}
