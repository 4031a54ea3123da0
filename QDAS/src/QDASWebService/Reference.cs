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

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="WebConnectExtResponse", WrapperNamespace="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service", IsWrapped=true)]
    public partial class WebConnectExtResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
        public int Result;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
        public int Handle;
        
        public WebConnectExtResponse() {
        }
        
        public WebConnectExtResponse(int Result, int Handle) {
            this.Result = Result;
            this.Handle = Handle;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service", ConfigurationName="QDASWebService.IQdas_Web_Service")]
    public interface IQdas_Web_Service {
        
        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#WebConnectExt", ReplyAction="*")]
        WebConnectExtResponse WebConnectExt(WebConnectExtRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#WebDisconnect", ReplyAction="*")]
        int WebDisconnect(int Handle);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#CreateQuery", ReplyAction="*")]
        int CreateQuery(int Handle, out int QueryHandle);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#FreeQuery", ReplyAction="*")]
        int FreeQuery(int Handle, int QueryHandle);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#CreateFilter", ReplyAction="*")]
        int CreateFilter(int Handle, int FilterType, int Key, string Value, int Operator, out int FilterHandle);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#FreeFilter", ReplyAction="*")]
        int FreeFilter(int Handle, int FilterHandle);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#AddFilterToQuery", ReplyAction="*")]
        int AddFilterToQuery(int Handle, int QueryHandle, int FilterHandle, int Link, int OpenBrackets, int CloseBrackets);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#GetFirstPartQuery", ReplyAction="*")]
        int GetFirstPartQuery(int Handle, int QueryHandle, string FieldList, out string PartData);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#GetNextPartQuery", ReplyAction="*")]
        int GetNextPartQuery(int Handle, int QueryHandle, out string PartData);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#ExecuteQuery", ReplyAction="*")]
        int ExecuteQuery(int Handle, int QueryHandle, string View);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#ExecuteQuery_Ext", ReplyAction="*")]
        int ExecuteQuery_Ext(int Handle, int QueryHandle, string View, bool ErrorCheckOnly, bool Calculate);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#GetGlobalInfo", ReplyAction="*")]
        int GetGlobalInfo(int Handle, int InfoType, int Index, int Key, out int Value);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#EvaluateAllChars", ReplyAction="*")]
        int EvaluateAllChars(int Handle);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#GetCharInfo", ReplyAction="*")]
        int GetCharInfo(int Handle, int Key, int PartIndex, int CharIndex, out string Value);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#GetStatResultEx", ReplyAction="*")]
        int GetStatResultEx(int Handle, int StatKey, int PartIndex, int Option, int CharIndex, int Value1, int Value2, int Value3, int Value4, int Value5, out string StatResult, out string Text1, out string Text2, out string Text3, out string Text4, out int Status, out double Number1, out double Number2, out double Number3, out double Number4, out double Number5);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#GetGraphicExt", ReplyAction="*")]
        int GetGraphicExt(int Handle, int GraphicId, int Option1, int PartIndex, int CharIndex, int Option2, int Option3, int Option4, int Option5, int Option6, int Option7, int Option8, int Option9, int Width, int Height, int Option10, int Option11, int Option12, int OutputFormat, out string GraphicStr);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#OccupyProductLicence", ReplyAction="*")]
        int OccupyProductLicence(int LicenceType);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#ReleaseProductLicence", ReplyAction="*")]
        int ReleaseProductLicence(int LicenceType);

        [System.ServiceModel.OperationContractAttribute(Action="urn:Qdas_Web_ServiceIntf-IQdas_Web_Service#ProductLicenceFreeCount", ReplyAction="*")]
        int ProductLicenceFreeCount(int LicenceType, out int FreeCount, out int TotalCount);
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public interface IQdas_Web_ServiceChannel : IQdas_Web_Service, System.ServiceModel.IClientChannel {
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public partial class Qdas_Web_ServiceClient : System.ServiceModel.ClientBase<IQdas_Web_Service>, IQdas_Web_Service {
        
        public Qdas_Web_ServiceClient() {
        }
        
        public Qdas_Web_ServiceClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public Qdas_Web_ServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        WebConnectExtResponse IQdas_Web_Service.WebConnectExt(WebConnectExtRequest request) {
            return base.Channel.WebConnectExt(request);
        }
        
        public int WebConnectExt(int ModuleID, int LanguageID, string UserID, string UserPwd, string ClientAddress, int QdasTool, out int Handle) {
            WebConnectExtRequest inValue = new WebConnectExtRequest(ModuleID, LanguageID, UserID, UserPwd, ClientAddress, QdasTool);
            WebConnectExtResponse retVal = ((IQdas_Web_Service)(this)).WebConnectExt(inValue);
            Handle = retVal.Handle;
            return retVal.Result;
        }
        
        public int WebDisconnect(int Handle) {
            return base.Channel.WebDisconnect(Handle);
        }

        public int CreateQuery(int Handle, out int QueryHandle) {
            return base.Channel.CreateQuery(Handle, out QueryHandle);
        }

        public int FreeQuery(int Handle, int QueryHandle) {
            return base.Channel.FreeQuery(Handle, QueryHandle);
        }

        public int CreateFilter(int Handle, int FilterType, int Key, string Value, int Operator, out int FilterHandle) {
            return base.Channel.CreateFilter(Handle, FilterType, Key, Value, Operator, out FilterHandle);
        }

        public int FreeFilter(int Handle, int FilterHandle) {
            return base.Channel.FreeFilter(Handle, FilterHandle);
        }

        public int AddFilterToQuery(int Handle, int QueryHandle, int FilterHandle, int Link, int OpenBrackets, int CloseBrackets) {
            return base.Channel.AddFilterToQuery(Handle, QueryHandle, FilterHandle, Link, OpenBrackets, CloseBrackets);
        }

        public int GetFirstPartQuery(int Handle, int QueryHandle, string FieldList, out string PartData) {
            return base.Channel.GetFirstPartQuery(Handle, QueryHandle, FieldList, out PartData);
        }

        public int GetNextPartQuery(int Handle, int QueryHandle, out string PartData) {
            return base.Channel.GetNextPartQuery(Handle, QueryHandle, out PartData);
        }

        public int ExecuteQuery(int Handle, int QueryHandle, string View) {
            return base.Channel.ExecuteQuery(Handle, QueryHandle, View);
        }

        public int ExecuteQuery_Ext(int Handle, int QueryHandle, string View, bool ErrorCheckOnly, bool Calculate) {
            return base.Channel.ExecuteQuery_Ext(Handle, QueryHandle, View, ErrorCheckOnly, Calculate);
        }

        public int GetGlobalInfo(int Handle, int InfoType, int Index, int Key, out int Value) {
            return base.Channel.GetGlobalInfo(Handle, InfoType, Index, Key, out Value);
        }

        public int EvaluateAllChars(int Handle) {
            return base.Channel.EvaluateAllChars(Handle);
        }

        public int GetCharInfo(int Handle, int Key, int PartIndex, int CharIndex, out string Value) {
            return base.Channel.GetCharInfo(Handle, Key, PartIndex, CharIndex, out Value);
        }

        public int GetStatResultEx(int Handle, int StatKey, int PartIndex, int Option, int CharIndex, int Value1, int Value2, int Value3, int Value4, int Value5, out string StatResult, out string Text1, out string Text2, out string Text3, out string Text4, out int Status, out double Number1, out double Number2, out double Number3, out double Number4, out double Number5) {
            return base.Channel.GetStatResultEx(Handle, StatKey, PartIndex, Option, CharIndex, Value1, Value2, Value3, Value4, Value5, out StatResult, out Text1, out Text2, out Text3, out Text4, out Status, out Number1, out Number2, out Number3, out Number4, out Number5);
        }

        public int GetGraphicExt(int Handle, int GraphicId, int Option1, int PartIndex, int CharIndex, int Option2, int Option3, int Option4, int Option5, int Option6, int Option7, int Option8, int Option9, int Width, int Height, int Option10, int Option11, int Option12, int OutputFormat, out string GraphicStr) {
            return base.Channel.GetGraphicExt(Handle, GraphicId, Option1, PartIndex, CharIndex, Option2, Option3, Option4, Option5, Option6, Option7, Option8, Option9, Width, Height, Option10, Option11, Option12, OutputFormat, out GraphicStr);
        }

        public int OccupyProductLicence(int LicenceType) {
            return base.Channel.OccupyProductLicence(LicenceType);
        }

        public int ReleaseProductLicence(int LicenceType) {
            return base.Channel.ReleaseProductLicence(LicenceType);
        }

        public int ProductLicenceFreeCount(int LicenceType, out int FreeCount, out int TotalCount) {
            return base.Channel.ProductLicenceFreeCount(LicenceType, out FreeCount, out TotalCount);
        }
    }
}
