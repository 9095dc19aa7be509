namespace Alsario.NamaAlert.Model.TagServer {
    using System.Diagnostics;
    using System.Xml.Serialization;
    using System;
    using System.CodeDom.Compiler;
    using System.Collections.Generic;
    using System.Runtime.Serialization;
    using System.ServiceModel;
    
    
    /// <summary>
    /// ArrayOfString 
    /// </summary>
    [CollectionDataContractAttribute(Name="ArrayOfString", Namespace="http://tempuri.org/", ItemName="string")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    public class ArrayOfString :  System.Collections.Generic.List<string> {
        
        public ArrayOfString() : 
                base() {
        }
    }
    
    /// <summary>
    /// AddRequestBody 
    /// </summary>
    [DataContractAttribute(Namespace="http://tempuri.org/")]
    [DebuggerStepThroughAttribute()]
    [GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class AddRequestBody {
        
        [DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public AuthorizationToken Token;
        
        [DataMemberAttribute(EmitDefaultValue=false, Order=1)]
        public AddDeleteParamerter[] Values;
        
        public AddRequestBody() {
        }

        public AddRequestBody(AuthorizationToken Token, AddDeleteParamerter[] Values) {
            this.Token = Token;
            this.Values = Values;
        }
    }
    
    /// <summary>
    /// AddResponseBody 
    /// </summary>
    [DataContractAttribute()]
    [DebuggerStepThroughAttribute()]
    [GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class AddResponseBody {

        public AddResponseBody() {
        }
    }
    
    /// <summary>
    /// DeleteRequestBody 
    /// </summary>
    [DataContractAttribute(Namespace="http://tempuri.org/")]
    [DebuggerStepThroughAttribute()]
    [GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class DeleteRequestBody {
        
        [DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public AuthorizationToken Token;
        
        [DataMemberAttribute(EmitDefaultValue=false, Order=1)]
        public AddDeleteParamerter[] Values;
        
        public DeleteRequestBody() {
        }

        public DeleteRequestBody(AuthorizationToken Token, AddDeleteParamerter[] Values) {
            this.Token = Token;
            this.Values = Values;
        }
    }
    
    /// <summary>
    /// DeleteResponseBody 
    /// </summary>
    [DataContractAttribute()]
    [DebuggerStepThroughAttribute()]
    [GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class DeleteResponseBody {

        public DeleteResponseBody() {
        }
    }
    
    /// <summary>
    /// ModifyRequestBody 
    /// </summary>
    [DataContractAttribute(Namespace="http://tempuri.org/")]
    [DebuggerStepThroughAttribute()]
    [GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class ModifyRequestBody {
        
        [DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public AuthorizationToken Token;
        
        [DataMemberAttribute(EmitDefaultValue=false, Order=1)]
        public ModifyParameter[] Values;
        
        public ModifyRequestBody() {
        }

        public ModifyRequestBody(AuthorizationToken Token, ModifyParameter[] Values) {
            this.Token = Token;
            this.Values = Values;
        }
    }
    
    /// <summary>
    /// ModifyResponseBody 
    /// </summary>
    [DataContractAttribute()]
    [DebuggerStepThroughAttribute()]
    [GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class ModifyResponseBody {

        public ModifyResponseBody() {
        }
    }
    
    /// <summary>
    /// GetTagsRequestBody 
    /// </summary>
    [DataContractAttribute(Namespace="http://tempuri.org/")]
    [DebuggerStepThroughAttribute()]
    [GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class GetTagsRequestBody {
        
        [DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public AuthorizationToken Token;
        
        [DataMemberAttribute(EmitDefaultValue=false, Order=1)]
        public GetParameter[] LiveInfos;
        
        public GetTagsRequestBody() {
        }

        public GetTagsRequestBody(AuthorizationToken Token, GetParameter[] LiveInfos) {
            this.Token = Token;
            this.LiveInfos = LiveInfos;
        }
    }
    
    /// <summary>
    /// GetTagsResponseBody 
    /// </summary>
    [DataContractAttribute(Namespace="http://tempuri.org/")]
    [DebuggerStepThroughAttribute()]
    [GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class GetTagsResponseBody {
        
        [DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public GetReturn GetTagsResult;
        
        public GetTagsResponseBody() {
        }

        public GetTagsResponseBody(GetReturn GetTagsResult) {
            this.GetTagsResult = GetTagsResult;
        }
    }
}
