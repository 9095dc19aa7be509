namespace Alsario.NamaAlert.Model.TagServer {
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class TagServerSoapClient : System.ServiceModel.ClientBase<TagServerSoap>, TagServerSoap {
        
        public TagServerSoapClient() {
        }
        
        public TagServerSoapClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public TagServerSoapClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public TagServerSoapClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public TagServerSoapClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        Alsario.NamaAlert.Model.TagServer.AddResponse Alsario.NamaAlert.Model.TagServer.TagServerSoap.Add(Alsario.NamaAlert.Model.TagServer.AddRequest request) {
            return base.Channel.Add(request);
        }
        
        public void Add(Alsario.NamaAlert.Model.TagServer.AuthorizationToken Token, Alsario.NamaAlert.Model.TagServer.AddDeleteParamerter[] Values) {
            Alsario.NamaAlert.Model.TagServer.AddRequest inValue = new Alsario.NamaAlert.Model.TagServer.AddRequest();
            inValue.Body = new Alsario.NamaAlert.Model.TagServer.AddRequestBody();
            inValue.Body.Token = Token;
            inValue.Body.Values = Values;
            Alsario.NamaAlert.Model.TagServer.AddResponse retVal = ((Alsario.NamaAlert.Model.TagServer.TagServerSoap)(this)).Add(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        Alsario.NamaAlert.Model.TagServer.DeleteResponse Alsario.NamaAlert.Model.TagServer.TagServerSoap.Delete(Alsario.NamaAlert.Model.TagServer.DeleteRequest request) {
            return base.Channel.Delete(request);
        }
        
        public void Delete(Alsario.NamaAlert.Model.TagServer.AuthorizationToken Token, Alsario.NamaAlert.Model.TagServer.AddDeleteParamerter[] Values) {
            Alsario.NamaAlert.Model.TagServer.DeleteRequest inValue = new Alsario.NamaAlert.Model.TagServer.DeleteRequest();
            inValue.Body = new Alsario.NamaAlert.Model.TagServer.DeleteRequestBody();
            inValue.Body.Token = Token;
            inValue.Body.Values = Values;
            Alsario.NamaAlert.Model.TagServer.DeleteResponse retVal = ((Alsario.NamaAlert.Model.TagServer.TagServerSoap)(this)).Delete(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        Alsario.NamaAlert.Model.TagServer.ModifyResponse Alsario.NamaAlert.Model.TagServer.TagServerSoap.Modify(Alsario.NamaAlert.Model.TagServer.ModifyRequest request) {
            return base.Channel.Modify(request);
        }
        
        public void Modify(Alsario.NamaAlert.Model.TagServer.AuthorizationToken Token, Alsario.NamaAlert.Model.TagServer.ModifyParameter[] Values) {
            Alsario.NamaAlert.Model.TagServer.ModifyRequest inValue = new Alsario.NamaAlert.Model.TagServer.ModifyRequest();
            inValue.Body = new Alsario.NamaAlert.Model.TagServer.ModifyRequestBody();
            inValue.Body.Token = Token;
            inValue.Body.Values = Values;
            Alsario.NamaAlert.Model.TagServer.ModifyResponse retVal = ((Alsario.NamaAlert.Model.TagServer.TagServerSoap)(this)).Modify(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        Alsario.NamaAlert.Model.TagServer.GetTagsResponse Alsario.NamaAlert.Model.TagServer.TagServerSoap.GetTags(Alsario.NamaAlert.Model.TagServer.GetTagsRequest request) {
            return base.Channel.GetTags(request);
        }
        
        public Alsario.NamaAlert.Model.TagServer.GetReturn GetTags(Alsario.NamaAlert.Model.TagServer.AuthorizationToken Token, Alsario.NamaAlert.Model.TagServer.GetParameter[] LiveInfos) {
            Alsario.NamaAlert.Model.TagServer.GetTagsRequest inValue = new Alsario.NamaAlert.Model.TagServer.GetTagsRequest();
            inValue.Body = new Alsario.NamaAlert.Model.TagServer.GetTagsRequestBody();
            inValue.Body.Token = Token;
            inValue.Body.LiveInfos = LiveInfos;
            Alsario.NamaAlert.Model.TagServer.GetTagsResponse retVal = ((Alsario.NamaAlert.Model.TagServer.TagServerSoap)(this)).GetTags(inValue);
            return retVal.Body.GetTagsResult;
        }
    }
}
