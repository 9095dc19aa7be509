/*
 * Collects tag add and delete requests for each station and caster pair, and turns them into
 * server parameters when drained. Add and Delete both go through Regist, which appends tag values
 * to the pair's add or delete list while holding SyncRoot. GetParameters holds the same lock and
 * passes each pair to EachProcess. EachProcess matches deletes with adds by position into modify
 * entries, sends what is left over as add or delete entries with fixed caps, and then all pending
 * requests are cleared.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Alsario.NamaAlert.Model;
using Alsario.NamaAlert.Engine.TagService.TagServer;

namespace Alsario.NamaAlert.Engine.CommunicationControl
{
    /// <summary>
    /// 単方向の通信を行うクラスです
    /// </summary>
    class OneWayTransactor
    {

        #region FieldsAndConstants

        /// <summary>
        /// Add,Modifyリストの1度に行う最大数です
        /// </summary>
        private const Int32 AddModifyMaxCount = 3;

        /// <summary>
        /// Deleteリクエストの1度に行う最大数です
        /// </summary>
        private const Int32 DeleteMaxCount = 1;

        /// <summary>
        /// リストの初期容量です
        /// </summary>
        private const Int32 ListDefaultCapacity = 5;

        /// <summary>
        /// タグ要求リスト
        /// </summary>
        Dictionary<LiveInfo, Lists> Dict;

        /// <summary>
        /// リクエスト種類です
        /// </summary>
        private enum RequestKind
        {
            /// <summary>
            /// Chooses which of a pair's two lists Regist appends to.
            /// </summary>
            Add = 1,
            Delete = 2
        }

        /// <summary>
        /// シンクロオブジェクト
        /// </summary>
        private Object SyncRoot;

        #endregion

        #region Constructor

        /// <summary>
        /// コンストラクタです
        /// </summary>
        public OneWayTransactor()
        {
            Dict = new System.Collections.Generic.Dictionary<LiveInfo, Lists>();
            // SyncRoot guards Dict, so a registration cannot interleave with GetParameters reading
            // and clearing it.
            SyncRoot = new Object();
        }

        #endregion

        #region RegistAddAndDeleteRequest
        /// <summary>
        /// Addリクエストを登録します
        /// </summary>
        /// <param name="StationId">放送局Id</param>
        /// <param name="Caster">放送者名</param>
        /// <param name="Tags">タグリスト</param>
        public void Add(String StationId, String Caster, IList<TagModel> Tags)
        {
            Regist(StationId, Caster, RequestKind.Add, Tags);
        }

        /// <summary>
        /// Deleteリクエストを登録します
        /// </summary>
        /// <param name="StationId">放送局Id</param>
        /// <param name="Caster">放送者名</param>
        /// <param name="Tags">タグリスト</param>

        public void Delete(String StationId, String Caster, IList<TagModel> Tags)
        {
            Regist(StationId, Caster, RequestKind.Delete, Tags);
        }

        /// <summary>
        /// リクエストを登録します
        /// </summary>
        /// <param name="StationId">放送局Id</param>
        /// <param name="Caster">放送者名</param>
        /// <param name="Kind">リクエストの種類</param>
        /// <param name="Tags">タグリスト</param>
        private void Regist(String StationId, String Caster, RequestKind Kind, IList<TagModel> Tags)
        {
            // Null or empty input registers nothing, and no empty entry is created in Dict.
            if (StationId == null || Caster == null || Tags == null || Tags.Count == 0)
                return;

            LiveInfo li;
            Lists lists;

            lock (SyncRoot)
            {
                // The lookup relies on LiveInfo's equality, so repeated registrations for a pair
                // that compares equal append to the same lists.
                li = new LiveInfo(StationId, Caster);

                if (!Dict.ContainsKey(li))
                    Dict.Add(li, new Lists());

                lists = Dict[li];

                // Values are stored untrimmed and repeats are kept, so one tag can appear twice,
                // or in both the add and delete lists.
                foreach (TagModel tag in Tags)
                {
                    //UserゾーンのTagのみ登録
                    if (tag != null && tag.Value.Trim().Length != 0 && tag.Kind == TagKind.User)
                        switch (Kind)
                        {
                            case RequestKind.Add:
                                lists.Add.Add(tag.Value);
                                break;

                            case RequestKind.Delete:
                                lists.Delete.Add(tag.Value);
                                break;
                        }
                }
            }

        }
        #endregion

        /// <summary>
        /// 登録されたリクエストからサーバーに送信するパラメータを取得します
        /// </summary>
        public ParametersCollection GetParameters()
        {
            ParametersCollection Ret = new ParametersCollection();

            lock (SyncRoot)
            {
                // Dict.Clear afterwards drops every pending entry, including tags past the caps in
                // EachProcess; they are not carried over to the next call.
                foreach (KeyValuePair<LiveInfo, Lists> item in Dict)
                {
                    EachProcess(item.Key, item.Value, Ret);
                }

                //リストを空にする
                Dict.Clear();
            }

            return Ret;
        }

        /// <summary>
        /// 放送局と放送者の組全てに対して行う処理
        /// </summary>
        /// <param name="liveInfo">放送局と放送者の組</param>
        /// <param name="lists">その組に対するタグリスト</param>
        /// <param name="Ret">パラメータの登録先</param>
        private void EachProcess(LiveInfo liveInfo, Lists lists, ParametersCollection Ret)
        {

            //タグ更新要求が無ければすぐに抜ける
            if (lists.Add.Count == 0 && lists.Delete.Count == 0) return;

            AddDeleteParamerter AddParameter = null;
            AddDeleteParamerter DeleteParameter = null;
            ModifyParameter ModifyParameter = null;

            // Delete-only case: only the first delete value is sent, e.g. Delete=[x,y] gives one
            // delete entry holding x.
            if (lists.Add.Count == 0 && lists.Delete.Count != 0)
            {
                DeleteParameter = new AddDeleteParamerter() { StationId = liveInfo.StationId, Caster = liveInfo.Caster, TagValue = new String[1] { lists.Delete[0] } };
            }
            else if (lists.Add.Count != 0 && lists.Delete.Count == 0)
            {
                // Add-only case: at most AddModifyMaxCount values are sent, e.g. Add=[a,b,c,d]
                // gives one add entry of a, b, c.
                AddParameter = new AddDeleteParamerter() { StationId = liveInfo.StationId, Caster = liveInfo.Caster };
                List<String> TempList = new List<String>();
                for (Int32 i = 0; i < lists.Add.Count; i++)
                {
                    if (i >= AddModifyMaxCount) break;
                    TempList.Add(lists.Add[i]);
                }
                AddParameter.TagValue = TempList.ToArray();
            }
            else
            {
                // The sign of SubtractCount picks the branch: zero means equal counts, positive
                // means more deletes, negative means more adds.
                Int32 SubtractCount = lists.Delete.Count - lists.Add.Count;

                ModifyParameter = new ModifyParameter() { StationId = liveInfo.StationId, Caster = liveInfo.Caster };
                List<ModifyPair> TempList = new List<ModifyPair>();
                ModifyPair Modify;

                if (SubtractCount == 0)
                {
                    for (Int32 i = 0; i < lists.Add.Count; i++)
                    {
                        if (i >= AddModifyMaxCount) break;
                        // Equal counts: the delete and add at the same position become one modify
                        // pair, e.g. Delete=[x,y], Add=[a,b] gives x→a and y→b.
                        Modify = new ModifyPair() { ModifyFrom = lists.Delete[i], ModifyTo = lists.Add[i] };
                        TempList.Add(Modify);
                    }

                    ModifyParameter.Tags = TempList.ToArray();
                }
                else if (SubtractCount > 0)
                {
                    Int32 i;
                    for (i = 0; i < lists.Add.Count; i++)
                    {
                        if (i >= AddModifyMaxCount) break;
                        Modify = new ModifyPair() { ModifyFrom = lists.Delete[i], ModifyTo = lists.Add[i] };
                        TempList.Add(Modify);
                    }

                    ModifyParameter.Tags = TempList.ToArray();


                    // Example: Add=[a,b], Delete=[x,y,z,w] gives modify x→a, y→b;
                    // MaxDeleteCount=2, so the delete entry holds z only. The index stays in range
                    // because Delete.Count exceeds Add.Count.
                    Int32 MaxDeleteCount = lists.Add.Count > AddModifyMaxCount ? AddModifyMaxCount : lists.Add.Count;

                    DeleteParameter = new AddDeleteParamerter() 
                    { StationId = liveInfo.StationId, 
                        Caster = liveInfo.Caster, 
                        TagValue = new String[]{ lists.Delete[MaxDeleteCount] } 
                    };
                }
                else
                {
                    Int32 i;
                    for (i = 0; i < lists.Delete.Count; i++)
                    {
                        if (i >= AddModifyMaxCount) break;
                        Modify = new ModifyPair() { ModifyFrom = lists.Delete[i], ModifyTo = lists.Add[i] };
                        TempList.Add(Modify);
                    }

                    ModifyParameter.Tags = TempList.ToArray();

                    Int32 MaxDeleteCount = lists.Delete.Count > AddModifyMaxCount ? AddModifyMaxCount : lists.Delete.Count;
                    // Example: Delete=[x], Add=[a,b,c,d,e] gives modify x→a; MaxDeleteCount=1 and
                    // MaxAddCount=4, so the add entry holds b, c, d.
                    Int32 MaxAddCount = MaxDeleteCount + AddModifyMaxCount;

                    AddParameter = new AddDeleteParamerter() { StationId = liveInfo.StationId, Caster = liveInfo.Caster };
                    List<String> TempAddList = new List<String>();
                    for (Int32 k = MaxDeleteCount; k < lists.Add.Count; k++)
                    {
                        if (k >= MaxAddCount) break;
                        TempAddList.Add(lists.Add[k]);
                    }
                    AddParameter.TagValue = TempAddList.ToArray();

                }


            }

            // Each parameter that was built goes into its own list in Ret; parameters left null
            // are skipped.
            if (DeleteParameter != null)
                Ret.RegistDeleteParameter(DeleteParameter);

            if (AddParameter != null)
                Ret.RegistAddParameter(AddParameter);

            if (ModifyParameter != null)
                Ret.RegistModifyParameter(ModifyParameter);
        }

        /// <summary>
        /// Holds a pair's pending values in registration order; EachProcess relies on that order to
        /// match deletes with adds by index.
        /// </summary>
        private class Lists
        {
            public List<String> Add;
            public List<String> Delete;

            public Lists()
            {
                Add = new List<String>(ListDefaultCapacity);
                Delete = new List<String>(ListDefaultCapacity);
            }
        }

    }
}
