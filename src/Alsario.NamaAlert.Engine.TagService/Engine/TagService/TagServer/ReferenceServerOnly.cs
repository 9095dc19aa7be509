using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Runtime.Serialization;

namespace Alsario.NamaAlert.Engine.TagService.TagServer
{
    [Serializable]
    [DataContract(Namespace = "http://schemas.datacontract.org/2004/07/Alsario.NamaAlert.Server.Parameters", Name = "AddDeleteParamerter")]
    [GeneratedCode("System.Runtime.Serialization", "3.0.0.0")]
    [DebuggerStepThrough]
    public class AddDeleteParamerter : CommonInformation
    {
        [OptionalField]
        private string[] TagValueField;

        [DataMember]
        public string[] TagValue
        {
            get { return TagValueField; }
            set
            {
                if (!ReferenceEquals(TagValueField, value))
                {
                    TagValueField = value;
                    RaisePropertyChanged("TagValue");
                }
            }
        }
    }



    [Serializable]
    [DataContract(Namespace = "http://schemas.datacontract.org/2004/07/Alsario.NamaAlert.Server.Parameters", Name = "ModifyParameter")]
    [GeneratedCode("System.Runtime.Serialization", "3.0.0.0")]
    [DebuggerStepThrough]
    public class ModifyParameter : CommonInformation
    {
        [OptionalField]
        private ModifyPair[] TagsField;

        [DataMember]
        public ModifyPair[] Tags
        {
            get { return TagsField; }
            set
            {
                if (!ReferenceEquals(TagsField, value))
                {
                    TagsField = value;
                    RaisePropertyChanged("Tags");
                }
            }
        }
    }



    [Serializable]
    [DataContract(Namespace = "http://schemas.datacontract.org/2004/07/Alsario.NamaAlert.Server.Parameters", Name = "GetParameter")]
    [GeneratedCode("System.Runtime.Serialization", "3.0.0.0")]
    [DebuggerStepThrough]
    public class GetParameter : CommonInformation
    {
    }



    [Serializable]
    [DataContract(Namespace = "http://schemas.datacontract.org/2004/07/Alsario.NamaAlert.Server.Parameters", Name = "TagInformation")]
    [GeneratedCode("System.Runtime.Serialization", "3.0.0.0")]
    [DebuggerStepThrough]
    public class TagInformation : CommonInformation
    {
        [OptionalField]
        private string[] TagValuesField;

        [DataMember]
        public string[] TagValues
        {
            get { return TagValuesField; }
            set
            {
                if (!ReferenceEquals(TagValuesField, value))
                {
                    TagValuesField = value;
                    RaisePropertyChanged("TagValues");
                }
            }
        }
    }
}
