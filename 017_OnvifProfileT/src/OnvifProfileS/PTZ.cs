namespace OnvifProfileS {
    using System.Xml.Serialization;
    using System;
    using System.Web.Services.Protocols;
    using System.Web.Services;
    using System.ComponentModel;
    using System.Web.Services.Description;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="PTZBinding", Namespace="http://www.onvif.org/ver10/ptz/wsdl")]
    public class PTZ : cOnvifClientProtocol {
        
        private System.Threading.SendOrPostCallback GetNodesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetNodeOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetConfigurationsOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetConfigurationOptionsOperationCompleted;
        
        private System.Threading.SendOrPostCallback SendAuxiliaryCommandOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetPresetsOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetPresetOperationCompleted;
        
        private System.Threading.SendOrPostCallback RemovePresetOperationCompleted;
        
        private System.Threading.SendOrPostCallback GotoPresetOperationCompleted;
        
        private System.Threading.SendOrPostCallback GotoHomePositionOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetHomePositionOperationCompleted;
        
        private System.Threading.SendOrPostCallback ContinuousMoveOperationCompleted;
        
        private System.Threading.SendOrPostCallback RelativeMoveOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetStatusOperationCompleted;
        
        private System.Threading.SendOrPostCallback AbsoluteMoveOperationCompleted;
        
        private System.Threading.SendOrPostCallback StopOperationCompleted;
        
        public PTZ() {
            this.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12;
            this.Url = "http://localhost:8000/WebService/PTZ";
        }

        public event GetNodesCompletedEventHandler GetNodesCompleted;
        
        public event GetNodeCompletedEventHandler GetNodeCompleted;
        
        public event GetConfigurationCompletedEventHandler GetConfigurationCompleted;
        
        public event GetConfigurationsCompletedEventHandler GetConfigurationsCompleted;
        
        public event SetConfigurationCompletedEventHandler SetConfigurationCompleted;
        
        public event GetConfigurationOptionsCompletedEventHandler GetConfigurationOptionsCompleted;
        
        public event SendAuxiliaryCommandCompletedEventHandler SendAuxiliaryCommandCompleted;
        
        public event GetPresetsCompletedEventHandler GetPresetsCompleted;
        
        public event SetPresetCompletedEventHandler SetPresetCompleted;
        
        public event RemovePresetCompletedEventHandler RemovePresetCompleted;
        
        public event GotoPresetCompletedEventHandler GotoPresetCompleted;
        
        public event GotoHomePositionCompletedEventHandler GotoHomePositionCompleted;
        
        public event SetHomePositionCompletedEventHandler SetHomePositionCompleted;
        
        public event ContinuousMoveCompletedEventHandler ContinuousMoveCompleted;
        
        public event RelativeMoveCompletedEventHandler RelativeMoveCompleted;
        
        public event GetStatusCompletedEventHandler GetStatusCompleted;
        
        public event AbsoluteMoveCompletedEventHandler AbsoluteMoveCompleted;
        
        public event StopCompletedEventHandler StopCompleted;
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/GetNodes", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("PTZNode")]
        public PTZNode[] GetNodes() {
            object[] results = this.Invoke("GetNodes", new object[0]);
            return ((PTZNode[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetNodes(System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetNodes", new object[0], callback, asyncState);
        }
        
        public PTZNode[] EndGetNodes(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((PTZNode[])(results[0]));
        }
        
        public void GetNodesAsync() {
            this.GetNodesAsync(null);
        }
        
        public void GetNodesAsync(object userState) {
            if ((this.GetNodesOperationCompleted == null)) {
                this.GetNodesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetNodesOperationCompleted);
            }
            this.InvokeAsync("GetNodes", new object[0], this.GetNodesOperationCompleted, userState);
        }
        
        private void OnGetNodesOperationCompleted(object arg) {
            if ((this.GetNodesCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetNodesCompleted(this, new GetNodesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/GetNode", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("PTZNode")]
        public PTZNode GetNode(string NodeToken, string NodeName) {
            object[] results = this.Invoke("GetNode", new object[] {
                        NodeToken,
                        NodeName});
            return ((PTZNode)(results[0]));
        }
        
        public System.IAsyncResult BeginGetNode(string NodeToken, string NodeName, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetNode", new object[] {
                        NodeToken,
                        NodeName}, callback, asyncState);
        }
        
        public PTZNode EndGetNode(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((PTZNode)(results[0]));
        }
        
        public void GetNodeAsync(string NodeToken, string NodeName) {
            this.GetNodeAsync(NodeToken, NodeName, null);
        }
        
        public void GetNodeAsync(string NodeToken, string NodeName, object userState) {
            if ((this.GetNodeOperationCompleted == null)) {
                this.GetNodeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetNodeOperationCompleted);
            }
            this.InvokeAsync("GetNode", new object[] {
                        NodeToken,
                        NodeName}, this.GetNodeOperationCompleted, userState);
        }
        
        private void OnGetNodeOperationCompleted(object arg) {
            if ((this.GetNodeCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetNodeCompleted(this, new GetNodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/GetConfiguration", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("PTZConfiguration")]
        public PTZConfiguration GetConfiguration(string ConfigurationToken, string ConfigurationName) {
            object[] results = this.Invoke("GetConfiguration", new object[] {
                        ConfigurationToken,
                        ConfigurationName});
            return ((PTZConfiguration)(results[0]));
        }
        
        public System.IAsyncResult BeginGetConfiguration(string ConfigurationToken, string ConfigurationName, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetConfiguration", new object[] {
                        ConfigurationToken,
                        ConfigurationName}, callback, asyncState);
        }
        
        public PTZConfiguration EndGetConfiguration(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((PTZConfiguration)(results[0]));
        }
        
        public void GetConfigurationAsync(string ConfigurationToken, string ConfigurationName) {
            this.GetConfigurationAsync(ConfigurationToken, ConfigurationName, null);
        }
        
        public void GetConfigurationAsync(string ConfigurationToken, string ConfigurationName, object userState) {
            if ((this.GetConfigurationOperationCompleted == null)) {
                this.GetConfigurationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetConfigurationOperationCompleted);
            }
            this.InvokeAsync("GetConfiguration", new object[] {
                        ConfigurationToken,
                        ConfigurationName}, this.GetConfigurationOperationCompleted, userState);
        }
        
        private void OnGetConfigurationOperationCompleted(object arg) {
            if ((this.GetConfigurationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetConfigurationCompleted(this, new GetConfigurationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/GetConfigurations", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("PTZConfiguration")]
        public PTZConfiguration[] GetConfigurations() {
            object[] results = this.Invoke("GetConfigurations", new object[0]);
            return ((PTZConfiguration[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetConfigurations(System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetConfigurations", new object[0], callback, asyncState);
        }
        
        public PTZConfiguration[] EndGetConfigurations(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((PTZConfiguration[])(results[0]));
        }
        
        public void GetConfigurationsAsync() {
            this.GetConfigurationsAsync(null);
        }
        
        public void GetConfigurationsAsync(object userState) {
            if ((this.GetConfigurationsOperationCompleted == null)) {
                this.GetConfigurationsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetConfigurationsOperationCompleted);
            }
            this.InvokeAsync("GetConfigurations", new object[0], this.GetConfigurationsOperationCompleted, userState);
        }
        
        private void OnGetConfigurationsOperationCompleted(object arg) {
            if ((this.GetConfigurationsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetConfigurationsCompleted(this, new GetConfigurationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/SetConfiguration", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetConfiguration(PTZConfiguration PTZConfiguration, bool ForcePersistence, [System.Xml.Serialization.XmlIgnoreAttribute()] bool ForcePersistenceSpecified) {
            this.Invoke("SetConfiguration", new object[] {
                        PTZConfiguration,
                        ForcePersistence,
                        ForcePersistenceSpecified});
        }
        
        public System.IAsyncResult BeginSetConfiguration(PTZConfiguration PTZConfiguration, bool ForcePersistence, bool ForcePersistenceSpecified, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetConfiguration", new object[] {
                        PTZConfiguration,
                        ForcePersistence,
                        ForcePersistenceSpecified}, callback, asyncState);
        }
        
        public void EndSetConfiguration(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetConfigurationAsync(PTZConfiguration PTZConfiguration, bool ForcePersistence, bool ForcePersistenceSpecified) {
            this.SetConfigurationAsync(PTZConfiguration, ForcePersistence, ForcePersistenceSpecified, null);
        }
        
        public void SetConfigurationAsync(PTZConfiguration PTZConfiguration, bool ForcePersistence, bool ForcePersistenceSpecified, object userState) {
            if ((this.SetConfigurationOperationCompleted == null)) {
                this.SetConfigurationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetConfigurationOperationCompleted);
            }
            this.InvokeAsync("SetConfiguration", new object[] {
                        PTZConfiguration,
                        ForcePersistence,
                        ForcePersistenceSpecified}, this.SetConfigurationOperationCompleted, userState);
        }
        
        private void OnSetConfigurationOperationCompleted(object arg) {
            if ((this.SetConfigurationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.SetConfigurationCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/GetConfigurationOptions", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("PTZConfigurationOptions")]
        public PTZConfigurationOptions GetConfigurationOptions(string ConfigurationToken) {
            object[] results = this.Invoke("GetConfigurationOptions", new object[] {
                        ConfigurationToken});
            return ((PTZConfigurationOptions)(results[0]));
        }
        
        public System.IAsyncResult BeginGetConfigurationOptions(string ConfigurationToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetConfigurationOptions", new object[] {
                        ConfigurationToken}, callback, asyncState);
        }
        
        public PTZConfigurationOptions EndGetConfigurationOptions(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((PTZConfigurationOptions)(results[0]));
        }
        
        public void GetConfigurationOptionsAsync(string ConfigurationToken) {
            this.GetConfigurationOptionsAsync(ConfigurationToken, null);
        }
        
        public void GetConfigurationOptionsAsync(string ConfigurationToken, object userState) {
            if ((this.GetConfigurationOptionsOperationCompleted == null)) {
                this.GetConfigurationOptionsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetConfigurationOptionsOperationCompleted);
            }
            this.InvokeAsync("GetConfigurationOptions", new object[] {
                        ConfigurationToken}, this.GetConfigurationOptionsOperationCompleted, userState);
        }
        
        private void OnGetConfigurationOptionsOperationCompleted(object arg) {
            if ((this.GetConfigurationOptionsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetConfigurationOptionsCompleted(this, new GetConfigurationOptionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/SendAuxiliaryCommand", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("AuxiliaryResponse")]
        public string SendAuxiliaryCommand(string ProfileToken, string AuxiliaryData) {
            object[] results = this.Invoke("SendAuxiliaryCommand", new object[] {
                        ProfileToken,
                        AuxiliaryData});
            return ((string)(results[0]));
        }
        
        public System.IAsyncResult BeginSendAuxiliaryCommand(string ProfileToken, string AuxiliaryData, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SendAuxiliaryCommand", new object[] {
                        ProfileToken,
                        AuxiliaryData}, callback, asyncState);
        }
        
        public string EndSendAuxiliaryCommand(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((string)(results[0]));
        }
        
        public void SendAuxiliaryCommandAsync(string ProfileToken, string AuxiliaryData) {
            this.SendAuxiliaryCommandAsync(ProfileToken, AuxiliaryData, null);
        }
        
        public void SendAuxiliaryCommandAsync(string ProfileToken, string AuxiliaryData, object userState) {
            if ((this.SendAuxiliaryCommandOperationCompleted == null)) {
                this.SendAuxiliaryCommandOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSendAuxiliaryCommandOperationCompleted);
            }
            this.InvokeAsync("SendAuxiliaryCommand", new object[] {
                        ProfileToken,
                        AuxiliaryData}, this.SendAuxiliaryCommandOperationCompleted, userState);
        }
        
        private void OnSendAuxiliaryCommandOperationCompleted(object arg) {
            if ((this.SendAuxiliaryCommandCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.SendAuxiliaryCommandCompleted(this, new SendAuxiliaryCommandCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/GetPresets", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("PTZPreset")]
        public PTZPreset[] GetPresets(string ProfileToken) {
            object[] results = this.Invoke("GetPresets", new object[] {
                        ProfileToken});
            return ((PTZPreset[])(results[0]));
        }
        
        public System.IAsyncResult BeginGetPresets(string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetPresets", new object[] {
                        ProfileToken}, callback, asyncState);
        }
        
        public PTZPreset[] EndGetPresets(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((PTZPreset[])(results[0]));
        }
        
        public void GetPresetsAsync(string ProfileToken) {
            this.GetPresetsAsync(ProfileToken, null);
        }
        
        public void GetPresetsAsync(string ProfileToken, object userState) {
            if ((this.GetPresetsOperationCompleted == null)) {
                this.GetPresetsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetPresetsOperationCompleted);
            }
            this.InvokeAsync("GetPresets", new object[] {
                        ProfileToken}, this.GetPresetsOperationCompleted, userState);
        }
        
        private void OnGetPresetsOperationCompleted(object arg) {
            if ((this.GetPresetsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetPresetsCompleted(this, new GetPresetsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/SetPreset", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetPreset(string ProfileToken, string PresetName, string PresetToken) {
            this.Invoke("SetPreset", new object[] {
                        ProfileToken,
                        PresetName,
                        PresetToken});
        }
        
        public System.IAsyncResult BeginSetPreset(string ProfileToken, string PresetName, string PresetToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetPreset", new object[] {
                        ProfileToken,
                        PresetName,
                        PresetToken}, callback, asyncState);
        }
        
        public void EndSetPreset(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetPresetAsync(string ProfileToken, string PresetName, string PresetToken) {
            this.SetPresetAsync(ProfileToken, PresetName, PresetToken, null);
        }
        
        public void SetPresetAsync(string ProfileToken, string PresetName, string PresetToken, object userState) {
            if ((this.SetPresetOperationCompleted == null)) {
                this.SetPresetOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetPresetOperationCompleted);
            }
            this.InvokeAsync("SetPreset", new object[] {
                        ProfileToken,
                        PresetName,
                        PresetToken}, this.SetPresetOperationCompleted, userState);
        }
        
        private void OnSetPresetOperationCompleted(object arg) {
            if ((this.SetPresetCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.SetPresetCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/RemovePreset", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void RemovePreset(string ProfileToken, string PresetName, string PresetToken) {
            this.Invoke("RemovePreset", new object[] {
                        ProfileToken,
                        PresetName,
                        PresetToken});
        }
        
        public System.IAsyncResult BeginRemovePreset(string ProfileToken, string PresetName, string PresetToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("RemovePreset", new object[] {
                        ProfileToken,
                        PresetName,
                        PresetToken}, callback, asyncState);
        }
        
        public void EndRemovePreset(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void RemovePresetAsync(string ProfileToken, string PresetName, string PresetToken) {
            this.RemovePresetAsync(ProfileToken, PresetName, PresetToken, null);
        }
        
        public void RemovePresetAsync(string ProfileToken, string PresetName, string PresetToken, object userState) {
            if ((this.RemovePresetOperationCompleted == null)) {
                this.RemovePresetOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRemovePresetOperationCompleted);
            }
            this.InvokeAsync("RemovePreset", new object[] {
                        ProfileToken,
                        PresetName,
                        PresetToken}, this.RemovePresetOperationCompleted, userState);
        }
        
        private void OnRemovePresetOperationCompleted(object arg) {
            if ((this.RemovePresetCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.RemovePresetCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/GotoPreset", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void GotoPreset(string ProfileToken, [System.Xml.Serialization.XmlElementAttribute(DataType="Name")] string PresetName, string PresetToken, PTZSpeed Speed) {
            this.Invoke("GotoPreset", new object[] {
                        ProfileToken,
                        PresetName,
                        PresetToken,
                        Speed});
        }
        
        public System.IAsyncResult BeginGotoPreset(string ProfileToken, string PresetName, string PresetToken, PTZSpeed Speed, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GotoPreset", new object[] {
                        ProfileToken,
                        PresetName,
                        PresetToken,
                        Speed}, callback, asyncState);
        }
        
        public void EndGotoPreset(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void GotoPresetAsync(string ProfileToken, string PresetName, string PresetToken, PTZSpeed Speed) {
            this.GotoPresetAsync(ProfileToken, PresetName, PresetToken, Speed, null);
        }
        
        public void GotoPresetAsync(string ProfileToken, string PresetName, string PresetToken, PTZSpeed Speed, object userState) {
            if ((this.GotoPresetOperationCompleted == null)) {
                this.GotoPresetOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGotoPresetOperationCompleted);
            }
            this.InvokeAsync("GotoPreset", new object[] {
                        ProfileToken,
                        PresetName,
                        PresetToken,
                        Speed}, this.GotoPresetOperationCompleted, userState);
        }
        
        private void OnGotoPresetOperationCompleted(object arg) {
            if ((this.GotoPresetCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GotoPresetCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/GotoHomePosition", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void GotoHomePosition(string ProfileToken, PTZSpeed Speed) {
            this.Invoke("GotoHomePosition", new object[] {
                        ProfileToken,
                        Speed});
        }
        
        public System.IAsyncResult BeginGotoHomePosition(string ProfileToken, PTZSpeed Speed, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GotoHomePosition", new object[] {
                        ProfileToken,
                        Speed}, callback, asyncState);
        }
        
        public void EndGotoHomePosition(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void GotoHomePositionAsync(string ProfileToken, PTZSpeed Speed) {
            this.GotoHomePositionAsync(ProfileToken, Speed, null);
        }
        
        public void GotoHomePositionAsync(string ProfileToken, PTZSpeed Speed, object userState) {
            if ((this.GotoHomePositionOperationCompleted == null)) {
                this.GotoHomePositionOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGotoHomePositionOperationCompleted);
            }
            this.InvokeAsync("GotoHomePosition", new object[] {
                        ProfileToken,
                        Speed}, this.GotoHomePositionOperationCompleted, userState);
        }
        
        private void OnGotoHomePositionOperationCompleted(object arg) {
            if ((this.GotoHomePositionCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GotoHomePositionCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/SetHomePosition", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetHomePosition(string ProfileToken) {
            this.Invoke("SetHomePosition", new object[] {
                        ProfileToken});
        }
        
        public System.IAsyncResult BeginSetHomePosition(string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetHomePosition", new object[] {
                        ProfileToken}, callback, asyncState);
        }
        
        public void EndSetHomePosition(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void SetHomePositionAsync(string ProfileToken) {
            this.SetHomePositionAsync(ProfileToken, null);
        }
        
        public void SetHomePositionAsync(string ProfileToken, object userState) {
            if ((this.SetHomePositionOperationCompleted == null)) {
                this.SetHomePositionOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetHomePositionOperationCompleted);
            }
            this.InvokeAsync("SetHomePosition", new object[] {
                        ProfileToken}, this.SetHomePositionOperationCompleted, userState);
        }
        
        private void OnSetHomePositionOperationCompleted(object arg) {
            if ((this.SetHomePositionCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.SetHomePositionCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/ContinuousMove", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void ContinuousMove(string ProfileToken, PTZSpeed Velocity, [System.Xml.Serialization.XmlElementAttribute(DataType="duration")] string Timeout) {
            this.Invoke("ContinuousMove", new object[] {
                        ProfileToken,
                        Velocity,
                        Timeout});
        }
        
        public System.IAsyncResult BeginContinuousMove(string ProfileToken, PTZSpeed Velocity, string Timeout, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("ContinuousMove", new object[] {
                        ProfileToken,
                        Velocity,
                        Timeout}, callback, asyncState);
        }
        
        public void EndContinuousMove(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void ContinuousMoveAsync(string ProfileToken, PTZSpeed Velocity, string Timeout) {
            this.ContinuousMoveAsync(ProfileToken, Velocity, Timeout, null);
        }
        
        public void ContinuousMoveAsync(string ProfileToken, PTZSpeed Velocity, string Timeout, object userState) {
            if ((this.ContinuousMoveOperationCompleted == null)) {
                this.ContinuousMoveOperationCompleted = new System.Threading.SendOrPostCallback(this.OnContinuousMoveOperationCompleted);
            }
            this.InvokeAsync("ContinuousMove", new object[] {
                        ProfileToken,
                        Velocity,
                        Timeout}, this.ContinuousMoveOperationCompleted, userState);
        }
        
        private void OnContinuousMoveOperationCompleted(object arg) {
            if ((this.ContinuousMoveCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.ContinuousMoveCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/RelativeMove", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void RelativeMove(string ProfileToken, PTZVector Translation, PTZSpeed Speed) {
            this.Invoke("RelativeMove", new object[] {
                        ProfileToken,
                        Translation,
                        Speed});
        }
        
        public System.IAsyncResult BeginRelativeMove(string ProfileToken, PTZVector Translation, PTZSpeed Speed, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("RelativeMove", new object[] {
                        ProfileToken,
                        Translation,
                        Speed}, callback, asyncState);
        }
        
        public void EndRelativeMove(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void RelativeMoveAsync(string ProfileToken, PTZVector Translation, PTZSpeed Speed) {
            this.RelativeMoveAsync(ProfileToken, Translation, Speed, null);
        }
        
        public void RelativeMoveAsync(string ProfileToken, PTZVector Translation, PTZSpeed Speed, object userState) {
            if ((this.RelativeMoveOperationCompleted == null)) {
                this.RelativeMoveOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRelativeMoveOperationCompleted);
            }
            this.InvokeAsync("RelativeMove", new object[] {
                        ProfileToken,
                        Translation,
                        Speed}, this.RelativeMoveOperationCompleted, userState);
        }
        
        private void OnRelativeMoveOperationCompleted(object arg) {
            if ((this.RelativeMoveCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.RelativeMoveCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/GetStatus", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("PTZStatus")]
        public PTZStatus GetStatus(string ProfileToken) {
            object[] results = this.Invoke("GetStatus", new object[] {
                        ProfileToken});
            return ((PTZStatus)(results[0]));
        }
        
        public System.IAsyncResult BeginGetStatus(string ProfileToken, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetStatus", new object[] {
                        ProfileToken}, callback, asyncState);
        }
        
        public PTZStatus EndGetStatus(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((PTZStatus)(results[0]));
        }
        
        public void GetStatusAsync(string ProfileToken) {
            this.GetStatusAsync(ProfileToken, null);
        }
        
        public void GetStatusAsync(string ProfileToken, object userState) {
            if ((this.GetStatusOperationCompleted == null)) {
                this.GetStatusOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetStatusOperationCompleted);
            }
            this.InvokeAsync("GetStatus", new object[] {
                        ProfileToken}, this.GetStatusOperationCompleted, userState);
        }
        
        private void OnGetStatusOperationCompleted(object arg) {
            if ((this.GetStatusCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetStatusCompleted(this, new GetStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/AbsoluteMove", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void AbsoluteMove(string ProfileToken, PTZVector Destination, PTZSpeed Speed) {
            this.Invoke("AbsoluteMove", new object[] {
                        ProfileToken,
                        Destination,
                        Speed});
        }
        
        public System.IAsyncResult BeginAbsoluteMove(string ProfileToken, PTZVector Destination, PTZSpeed Speed, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("AbsoluteMove", new object[] {
                        ProfileToken,
                        Destination,
                        Speed}, callback, asyncState);
        }
        
        public void EndAbsoluteMove(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void AbsoluteMoveAsync(string ProfileToken, PTZVector Destination, PTZSpeed Speed) {
            this.AbsoluteMoveAsync(ProfileToken, Destination, Speed, null);
        }
        
        public void AbsoluteMoveAsync(string ProfileToken, PTZVector Destination, PTZSpeed Speed, object userState) {
            if ((this.AbsoluteMoveOperationCompleted == null)) {
                this.AbsoluteMoveOperationCompleted = new System.Threading.SendOrPostCallback(this.OnAbsoluteMoveOperationCompleted);
            }
            this.InvokeAsync("AbsoluteMove", new object[] {
                        ProfileToken,
                        Destination,
                        Speed}, this.AbsoluteMoveOperationCompleted, userState);
        }
        
        private void OnAbsoluteMoveOperationCompleted(object arg) {
            if ((this.AbsoluteMoveCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.AbsoluteMoveCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/ptz/wsdl/Stop", RequestElementName="StopRequest", RequestNamespace="http://www.onvif.org/ver10/ptz/wsdl", ResponseNamespace="http://www.onvif.org/ver10/ptz/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void Stop(string ProfileToken, bool PanTilt, [System.Xml.Serialization.XmlIgnoreAttribute()] bool PanTiltSpecified, bool Zoom, [System.Xml.Serialization.XmlIgnoreAttribute()] bool ZoomSpecified) {
            this.Invoke("Stop", new object[] {
                        ProfileToken,
                        PanTilt,
                        PanTiltSpecified,
                        Zoom,
                        ZoomSpecified});
        }
        
        public System.IAsyncResult BeginStop(string ProfileToken, bool PanTilt, bool PanTiltSpecified, bool Zoom, bool ZoomSpecified, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("Stop", new object[] {
                        ProfileToken,
                        PanTilt,
                        PanTiltSpecified,
                        Zoom,
                        ZoomSpecified}, callback, asyncState);
        }
        
        public void EndStop(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }
        
        public void StopAsync(string ProfileToken, bool PanTilt, bool PanTiltSpecified, bool Zoom, bool ZoomSpecified) {
            this.StopAsync(ProfileToken, PanTilt, PanTiltSpecified, Zoom, ZoomSpecified, null);
        }
        
        public void StopAsync(string ProfileToken, bool PanTilt, bool PanTiltSpecified, bool Zoom, bool ZoomSpecified, object userState) {
            if ((this.StopOperationCompleted == null)) {
                this.StopOperationCompleted = new System.Threading.SendOrPostCallback(this.OnStopOperationCompleted);
            }
            this.InvokeAsync("Stop", new object[] {
                        ProfileToken,
                        PanTilt,
                        PanTiltSpecified,
                        Zoom,
                        ZoomSpecified}, this.StopOperationCompleted, userState);
        }
        
        private void OnStopOperationCompleted(object arg) {
            if ((this.StopCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.StopCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        public new void CancelAsync(object userState) {
            base.CancelAsync(userState);
        }
    }
}
