namespace OnvifProfileS {
    using System.Xml.Serialization;
    using System.Web.Services.Protocols;
    using System.Web.Services;
    using System.ComponentModel;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="DeviceBinding", Namespace="http://www.onvif.org/ver10/device/wsdl")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DeviceEntity))]
    public partial class DeviceBinding : cOnvifClientProtocol {
        
        private System.Threading.SendOrPostCallback GetDeviceInformationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetSystemDateAndTimeOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetSystemDateAndTimeOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetSystemFactoryDefaultOperationCompleted;
        
        private System.Threading.SendOrPostCallback UpgradeSystemFirmwareOperationCompleted;
        
        private System.Threading.SendOrPostCallback SystemRebootOperationCompleted;
        
        private System.Threading.SendOrPostCallback RestoreSystemOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetSystemBackupOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetSystemLogOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetSystemSupportInformationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetScopesOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetScopesOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddScopesOperationCompleted;
        
        private System.Threading.SendOrPostCallback RemoveScopesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetDiscoveryModeOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetDiscoveryModeOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetRemoteDiscoveryModeOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetRemoteDiscoveryModeOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetDPAddressesOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetDPAddressesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetUsersOperationCompleted;
        
        private System.Threading.SendOrPostCallback CreateUsersOperationCompleted;
        
        private System.Threading.SendOrPostCallback DeleteUsersOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetUserOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetWsdlUrlOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCapabilitiesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetHostnameOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetHostnameOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetDNSOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetDNSOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetNTPOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetNTPOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetDynamicDNSOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetDynamicDNSOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetNetworkInterfacesOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetNetworkInterfacesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetNetworkProtocolsOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetNetworkProtocolsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetNetworkDefaultGatewayOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetNetworkDefaultGatewayOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetZeroConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetZeroConfigurationOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetIPAddressFilterOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetIPAddressFilterOperationCompleted;
        
        private System.Threading.SendOrPostCallback AddIPAddressFilterOperationCompleted;
        
        private System.Threading.SendOrPostCallback RemoveIPAddressFilterOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetAccessPolicyOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetAccessPolicyOperationCompleted;
        
        private System.Threading.SendOrPostCallback CreateCertificateOperationCompleted;

        private System.Threading.SendOrPostCallback GetCertificatesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetCertificatesStatusOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetCertificatesStatusOperationCompleted;
        
        private System.Threading.SendOrPostCallback DeleteCertificatesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetPkcs10RequestOperationCompleted;
        
        private System.Threading.SendOrPostCallback LoadCertificatesOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetClientCertificateModeOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetClientCertificateModeOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetRelayOutputsOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetRelayOutputSettingsOperationCompleted;
        
        private System.Threading.SendOrPostCallback SetRelayOutputStateOperationCompleted;
        
        /// <remarks/>
        public DeviceBinding() {
            this.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12;
        }

        /// <remarks/>
        public event GetDeviceInformationCompletedEventHandler GetDeviceInformationCompleted;
        
        /// <remarks/>
        public event SetSystemDateAndTimeCompletedEventHandler SetSystemDateAndTimeCompleted;
        
        /// <remarks/>
        public event GetSystemDateAndTimeCompletedEventHandler GetSystemDateAndTimeCompleted;
        
        /// <remarks/>
        public event SetSystemFactoryDefaultCompletedEventHandler SetSystemFactoryDefaultCompleted;
        
        /// <remarks/>
        public event UpgradeSystemFirmwareCompletedEventHandler UpgradeSystemFirmwareCompleted;
        
        /// <remarks/>
        public event SystemRebootCompletedEventHandler SystemRebootCompleted;
        
        /// <remarks/>
        public event RestoreSystemCompletedEventHandler RestoreSystemCompleted;
        
        /// <remarks/>
        public event GetSystemBackupCompletedEventHandler GetSystemBackupCompleted;
        
        /// <remarks/>
        public event GetSystemLogCompletedEventHandler GetSystemLogCompleted;
        
        /// <remarks/>
        public event GetSystemSupportInformationCompletedEventHandler GetSystemSupportInformationCompleted;
        
        /// <remarks/>
        public event GetScopesCompletedEventHandler GetScopesCompleted;
        
        /// <remarks/>
        public event SetScopesCompletedEventHandler SetScopesCompleted;
        
        /// <remarks/>
        public event AddScopesCompletedEventHandler AddScopesCompleted;
        
        /// <remarks/>
        public event RemoveScopesCompletedEventHandler RemoveScopesCompleted;
        
        /// <remarks/>
        public event GetDiscoveryModeCompletedEventHandler GetDiscoveryModeCompleted;
        
        /// <remarks/>
        public event SetDiscoveryModeCompletedEventHandler SetDiscoveryModeCompleted;
        
        /// <remarks/>
        public event GetRemoteDiscoveryModeCompletedEventHandler GetRemoteDiscoveryModeCompleted;
        
        /// <remarks/>
        public event SetRemoteDiscoveryModeCompletedEventHandler SetRemoteDiscoveryModeCompleted;
        
        /// <remarks/>
        public event GetDPAddressesCompletedEventHandler GetDPAddressesCompleted;
        
        /// <remarks/>
        public event SetDPAddressesCompletedEventHandler SetDPAddressesCompleted;
    }
}
