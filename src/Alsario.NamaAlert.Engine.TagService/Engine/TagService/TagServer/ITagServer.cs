using System;
using System.ServiceModel;

namespace Alsario.NamaAlert.Engine.TagService.TagServer
{
    /// <summary>
    /// 通信に関するインターフェイスです
    /// </summary>
    [ServiceContract(ConfigurationName = "TagServer.ITagServer")]
    [System.CodeDom.Compiler.GeneratedCode("System.ServiceModel", "3.0.0.0")]
    public interface ITagServer
    {
        /// <summary>
        /// Add
        /// </summary>
        /// <param name="Token">認証トークン</param>
        /// <param name="Parameter">パラメータ</param>
        [OperationContract(Action = "http://tempuri.org/ITagServer/Add", ReplyAction = "http://tempuri.org/ITagServer/AddResponse")]
        void Add(AuthorizationTokenParameter Token, AddDeleteParamerter[] Parameter);

        /// <summary>
        /// Delete
        /// </summary>
        /// <param name="Token">認証トークン</param>
        /// <param name="Parameter">パラメータ</param>
        [OperationContract(Action = "http://tempuri.org/ITagServer/Delete", ReplyAction = "http://tempuri.org/ITagServer/DeleteResponse")]
        void Delete(AuthorizationTokenParameter Token, AddDeleteParamerter[] Parameter);

        /// <summary>
        /// Modify
        /// </summary>
        /// <param name="Token">認証トークン</param>
        /// <param name="Parameter">パラメータ</param>
        [OperationContract(Action = "http://tempuri.org/ITagServer/Modify", ReplyAction = "http://tempuri.org/ITagServer/ModifyResponse")]
        void Modify(AuthorizationTokenParameter Token, ModifyParameter[] Parameter);

        /// <summary>
        /// GetTags
        /// </summary>
        /// <param name="Token">認証トークン</param>
        /// <param name="Parameter">パラメータ</param>
        /// <returns>戻り値</returns>
        [OperationContract(Action = "http://tempuri.org/ITagServer/GetTags", ReplyAction = "http://tempuri.org/ITagServer/GetTagsResponse")]
        GetReturn GetTags(AuthorizationTokenParameter Token, GetParameter[] Parameter);

    }
}
