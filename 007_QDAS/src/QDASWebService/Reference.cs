namespace QDAS.QDASWebService {
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDistribution", WrapperNamespace="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service", IsWrapped=true)]
    public partial class GetDistributionRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
        public int Handle;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
        public int DistgroupNr;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=2)]
        public int DistNr;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=3)]
        public string Input1;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=4)]
        public string Input2;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=5)]
        public string Input3;

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=6)]
        public string Input4;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=7)]
        public string Input5;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=8)]
        public string Input6;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=9)]
        public string Input7;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=10)]
        public int Width;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=11)]
        public int Height;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=12)]
        public int Width2;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=13)]
        public int Height2;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=14)]
        public int OutputFormat;
        
        public GetDistributionRequest() {
        }
        
        public GetDistributionRequest(int Handle, int DistgroupNr, int DistNr, string Input1, string Input2, string Input3, string Input4, string Input5, string Input6, string Input7, int Width, int Height, int Width2, int Height2, int OutputFormat) {
            this.Handle = Handle;
            this.DistgroupNr = DistgroupNr;
            this.DistNr = DistNr;
            this.Input1 = Input1;
            this.Input2 = Input2;
            this.Input3 = Input3;
            this.Input4 = Input4;
            this.Input5 = Input5;
            this.Input6 = Input6;
            this.Input7 = Input7;
            this.Width = Width;
            this.Height = Height;
            this.Width2 = Width2;
            this.Height2 = Height2;
            this.OutputFormat = OutputFormat;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="GetDistributionResponse", WrapperNamespace="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service", IsWrapped=true)]
    public partial class GetDistributionResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
        public int Result;

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
        public string GraphicStr;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=2)]
        public string GraphicStr2;
        
        public GetDistributionResponse() {
        }
        
        public GetDistributionResponse(int Result, string GraphicStr, string GraphicStr2) {
            this.Result = Result;
            this.GraphicStr = GraphicStr;
            this.GraphicStr2 = GraphicStr2;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="SessionCount", WrapperNamespace="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service", IsWrapped=true)]
    public partial class SessionCountRequest {
        
        public SessionCountRequest() {
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="SessionCountResponse", WrapperNamespace="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service", IsWrapped=true)]
    public partial class SessionCountResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
        public int Result;
        
        public SessionCountResponse() {
        }
        
        public SessionCountResponse(int Result) {
            this.Result = Result;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="WebConnect", WrapperNamespace="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service", IsWrapped=true)]
    public partial class WebConnectRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
        public int ModuleID;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
        public int LanguageID;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=2)]
        public string UserID;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=3)]
        public string UserPwd;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=4)]
        public string ClientAddress;
        
        public WebConnectRequest() {
        }
        
        public WebConnectRequest(int ModuleID, int LanguageID, string UserID, string UserPwd, string ClientAddress) {
            this.ModuleID = ModuleID;
            this.LanguageID = LanguageID;
            this.UserID = UserID;
            this.UserPwd = UserPwd;
            this.ClientAddress = ClientAddress;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="WebConnectResponse", WrapperNamespace="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service", IsWrapped=true)]
    public partial class WebConnectResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
        public int Result;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
        public int Handle;
        
        public WebConnectResponse() {
        }
        
        public WebConnectResponse(int Result, int Handle) {
            this.Result = Result;
            this.Handle = Handle;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="WebConnectExt", WrapperNamespace="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service", IsWrapped=true)]
    public partial class WebConnectExtRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
        public int ModuleID;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
        public int LanguageID;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=2)]
        public string UserID;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=3)]
        public string UserPwd;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=4)]
        public string ClientAddress;

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=5)]
        public int QdasTool;
        
        public WebConnectExtRequest() {
        }
        
        public WebConnectExtRequest(int ModuleID, int LanguageID, string UserID, string UserPwd, string ClientAddress, int QdasTool) {
            this.ModuleID = ModuleID;
            this.LanguageID = LanguageID;
            this.UserID = UserID;
            this.UserPwd = UserPwd;
            this.ClientAddress = ClientAddress;
            this.QdasTool = QdasTool;
        }
    }
}
