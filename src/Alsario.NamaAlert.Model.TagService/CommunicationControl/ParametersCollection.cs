/*
 * Collects tag-server add, delete and modify requests into three separate lists and hands each
 * list back as an array. Callers register requests one at a time through the Regist methods, then
 * read them out with the Get methods. An empty list reads back as null rather than as an empty
 * array, so callers must check for null before using the result.
 */
using System.Collections.Generic;

using Alsario.NamaAlert.Model;

namespace Alsario.NamaAlert.CommunicationControl
{
    /// <summary>
    /// パラメータセット用のクラス
    /// </summary>
    internal class ParametersCollection
    {
        #region  Field
        /// <summary>
        /// Pending add requests, kept in registration order. All three lists are created in the
        /// constructor and never replaced, so they are never null.
        /// </summary>
        private List<TagServer.AddDeleteParamerter> AddList_;
        private List<TagServer.AddDeleteParamerter> DeleteList_;
        private List<TagServer.ModifyParameter> ModifyList_;
        #endregion

        #region  Constructor

        /// <summary>
        /// ParametersCollectionクラスのインスタンス化
        /// </summary>
        public ParametersCollection()
        {
            this.AddList_ = new List<TagServer.AddDeleteParamerter>();
            this.DeleteList_ = new List<TagServer.AddDeleteParamerter>();
            this.ModifyList_ = new List<TagServer.ModifyParameter>();
        }
        #endregion

        #region  Method

        #region  Get
        /// <summary>
        /// 登録用パラメータを取得
        /// </summary>
        /// <returns>追加用パラメータ配列</returns>
        public TagServer.AddDeleteParamerter[] GetAddParameters()
        {
            // Returning null for an empty list lets a caller tell "nothing to send" apart from a
            // filled request set. ToArray builds a new array on each call, so later registrations
            // do not change an array already handed out.
            if ( this.AddList_.Count == 0 ) return null;
            return this.AddList_.ToArray();
        }
        
        /// <summary>
        /// 削除用パラメータを取得
        /// </summary>
        /// <returns>削除用パラメータ配列</returns>
        public TagServer.AddDeleteParamerter[] GetDeleteParameters()
        {
            if ( this.DeleteList_.Count == 0 ) return null;
            return this.DeleteList_.ToArray();
        }
        
        /// <summary>
        /// 修正用パラメータを取得
        /// </summary>
        /// <returns>修正用パラメータ配列</returns>
        public TagServer.ModifyParameter[] GetModifyParameters()
        {
            if ( this.ModifyList_.Count == 0 ) return null;
            return this.ModifyList_.ToArray();
        }
        #endregion

        #region  Regist
        /// <summary>
        /// 登録要求を追加
        /// </summary>
        /// <param name="Parameter">要求パラメータ</param>
        public void RegistAddParameter( TagServer.AddDeleteParamerter Parameter )
        {
            // Null parameters are dropped silently here and in the other Regist methods, so the
            // arrays returned by the Get methods never contain null entries.
            if ( Parameter == null ) return;
            this.AddList_.Add( Parameter );
        }

        /// <summary>
        /// 削除要求を追加
        /// </summary>
        /// <param name="Parameter">要求パラメータ</param>
        public void RegistDeleteParameter( TagServer.AddDeleteParamerter Parameter )
        {
            if ( Parameter == null ) return;
            this.DeleteList_.Add( Parameter );
        }

        /// <summary>
        /// 修正要求を追加
        /// </summary>
        /// <param name="Parameter">要求パラメータ</param>
        public void RegistModifyParameter( TagServer.ModifyParameter Parameter )
        {
            if ( Parameter == null ) return;
            this.ModifyList_.Add( Parameter );
        }
        #endregion
        #endregion
    }
}
