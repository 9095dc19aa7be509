/*
 * Holds the add, delete and modify parameters for one send to the tag server, each kind in its own
 * list. OneWayTransactor fills it through the Regist methods, which ignore null. The getters
 * return a copied array, or null when a list is empty, so callers must check for null before
 * sending.
 */
using System.Collections.Generic;
using System.Linq;
using Alsario.NamaAlert.Engine.TagService.TagServer;

namespace Alsario.NamaAlert.Engine.CommunicationControl
{
    /// <summary>
    /// サーバーに対してのパラメータを格納するクラスです
    /// </summary>
    class ParametersCollection
    {
        #region Fields

        /// <summary>
        /// Nothing in this class removes entries, so the lists only grow over an instance's life.
        /// </summary>
        private List<AddDeleteParamerter> AddList_;
        private List<AddDeleteParamerter> DeleteList_;
        private List<ModifyParameter> ModifyList_;
        
        #endregion
        
        #region Constructor

        public ParametersCollection()
        {
            AddList_ = new List<AddDeleteParamerter>();
            DeleteList_ = new List<AddDeleteParamerter>();
            ModifyList_ = new List<ModifyParameter>();
        }

        #endregion

        #region Public Method

        /// <summary>
        /// サーバーに送信する「AddDeleteParameter」を取得します
        /// </summary>
        /// <returns>サーバーに送信するパラメータ</returns>
        public AddDeleteParamerter[] GetAddParameters()
        {
            // Null, rather than an empty array, signals that there is nothing of this kind to
            // send.
            if (AddList_.Count == 0) return null;
            return AddList_.ToArray();
        }
        
        /// <summary>
        /// サーバーに送信する「DeleteParameter」を取得します
        /// </summary>
        /// <returns>サーバーに送信するパラメータ</returns>
        public AddDeleteParamerter[] GetDeleteParameters()
        {
            if (DeleteList_.Count == 0) return null;
            return DeleteList_.ToArray();
        }

        /// <summary>
        /// サーバーに送信する「ModifyParameter」を取得します
        /// </summary>
        /// <returns>サーバーに送信するパラメータ</returns>
        public ModifyParameter[] GetModifyParameters()
        {
            if (ModifyList_.Count == 0) return null;
            return ModifyList_.ToArray();
        }

        public void RegistAddParameter(AddDeleteParamerter Parameter)
        {
            if (Parameter == null) return;
            AddList_.Add(Parameter);
        }
        public void RegistDeleteParameter(AddDeleteParamerter Parameter)
        {
            if (Parameter == null) return;
            DeleteList_.Add(Parameter);
        }

        public void RegistModifyParameter(ModifyParameter Parameter)
        {
            if (Parameter == null) return;
            ModifyList_.Add(Parameter);
        }

        #endregion

    }
}
