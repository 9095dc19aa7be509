using System;

using System.CodeDom.Compiler;                  //compiler Object
using System.Diagnostics;                       //attribute use
using System.ServiceModel;                      //serviceModel attribute use
using System.Runtime.Serialization;             //serviceModel attribute use

namespace Alsario.NamaAlert.Model.TagServer {
    /// <summary>
    /// 操作クライアントクラス定義
    /// </summary>
    [GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [ServiceContractAttribute(ConfigurationName = "TagServer.TagServerSoap")]
    public interface TagServerSoap {
        
        [OperationContractAttribute(Action = "http://tempuri.org/Add", ReplyAction = "*")]
        AddResponse Add(AddRequest request);
        
        [OperationContractAttribute(Action = "http://tempuri.org/Delete", ReplyAction = "*")]
        DeleteResponse Delete(DeleteRequest request);
        
        [OperationContractAttribute(Action = "http://tempuri.org/Modify", ReplyAction = "*")]
        ModifyResponse Modify(ModifyRequest request);
        
        [OperationContractAttribute(Action = "http://tempuri.org/GetTags", ReplyAction = "*")]
        GetTagsResponse GetTags(GetTagsRequest request);
    }
}
