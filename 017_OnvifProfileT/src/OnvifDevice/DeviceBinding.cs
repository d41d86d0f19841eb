#pragma warning disable 1591

namespace OnvifDevice {
    using System;
    using System.Web.Services;
    using System.Diagnostics;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    using System.ComponentModel;
    using System.Xml;
    using Microsoft.Web.Services3;


    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="DeviceBinding", Namespace="http://www.onvif.org/ver10/device/wsdl")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DeviceEntity))]
    public partial class DeviceBinding : belnotec.OnvifClientProtocol {
        private System.Threading.SendOrPostCallback GetServicesOperationCompleted;

        private System.Threading.SendOrPostCallback GetServiceCapabilitiesOperationCompleted;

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

        private System.Threading.SendOrPostCallback GetEndpointReferenceOperationCompleted;

        private System.Threading.SendOrPostCallback GetRemoteUserOperationCompleted;

        private System.Threading.SendOrPostCallback SetRemoteUserOperationCompleted;

        private System.Threading.SendOrPostCallback GetUsersOperationCompleted;

        private System.Threading.SendOrPostCallback CreateUsersOperationCompleted;

        private System.Threading.SendOrPostCallback DeleteUsersOperationCompleted;

        private System.Threading.SendOrPostCallback SetUserOperationCompleted;

        private System.Threading.SendOrPostCallback GetWsdlUrlOperationCompleted;

        private System.Threading.SendOrPostCallback GetPasswordComplexityOptionsOperationCompleted;

        private System.Threading.SendOrPostCallback GetPasswordComplexityConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback SetPasswordComplexityConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback GetPasswordHistoryConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback SetPasswordHistoryConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback GetAuthFailureWarningOptionsOperationCompleted;

        private System.Threading.SendOrPostCallback GetAuthFailureWarningConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback SetAuthFailureWarningConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback GetCapabilitiesOperationCompleted;

        private System.Threading.SendOrPostCallback GetHostnameOperationCompleted;

        private System.Threading.SendOrPostCallback SetHostnameOperationCompleted;

        private System.Threading.SendOrPostCallback SetHostnameFromDHCPOperationCompleted;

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

        private System.Threading.SendOrPostCallback GetRelayOutputsOperationCompleted;

        private System.Threading.SendOrPostCallback SetRelayOutputSettingsOperationCompleted;

        private System.Threading.SendOrPostCallback SetRelayOutputStateOperationCompleted;

        private System.Threading.SendOrPostCallback SendAuxiliaryCommandOperationCompleted;

        private System.Threading.SendOrPostCallback GetDot11CapabilitiesOperationCompleted;

        private System.Threading.SendOrPostCallback GetDot11StatusOperationCompleted;

        private System.Threading.SendOrPostCallback ScanAvailableDot11NetworksOperationCompleted;

        private System.Threading.SendOrPostCallback GetSystemUrisOperationCompleted;

        private System.Threading.SendOrPostCallback StartFirmwareUpgradeOperationCompleted;

        private System.Threading.SendOrPostCallback StartSystemRestoreOperationCompleted;

        private System.Threading.SendOrPostCallback GetStorageConfigurationsOperationCompleted;

        private System.Threading.SendOrPostCallback CreateStorageConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback GetStorageConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback SetStorageConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback DeleteStorageConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback GetGeoLocationOperationCompleted;

        private System.Threading.SendOrPostCallback SetGeoLocationOperationCompleted;

        private System.Threading.SendOrPostCallback DeleteGeoLocationOperationCompleted;

        private System.Threading.SendOrPostCallback CreateCertificateOperationCompleted;

        private System.Threading.SendOrPostCallback GetCertificatesOperationCompleted;

        private System.Threading.SendOrPostCallback GetCertificatesStatusOperationCompleted;

        private System.Threading.SendOrPostCallback SetCertificatesStatusOperationCompleted;

        private System.Threading.SendOrPostCallback DeleteCertificatesOperationCompleted;

        private System.Threading.SendOrPostCallback GetPkcs10RequestOperationCompleted;

        private System.Threading.SendOrPostCallback LoadCertificatesOperationCompleted;

        private System.Threading.SendOrPostCallback GetClientCertificateModeOperationCompleted;

        private System.Threading.SendOrPostCallback SetClientCertificateModeOperationCompleted;

        private System.Threading.SendOrPostCallback GetCACertificatesOperationCompleted;

        private System.Threading.SendOrPostCallback LoadCertificateWithPrivateKeyOperationCompleted;

        private System.Threading.SendOrPostCallback GetCertificateInformationOperationCompleted;

        private System.Threading.SendOrPostCallback LoadCACertificatesOperationCompleted;

        private System.Threading.SendOrPostCallback CreateDot1XConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback SetDot1XConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback GetDot1XConfigurationOperationCompleted;

        private System.Threading.SendOrPostCallback GetDot1XConfigurationsOperationCompleted;

        private System.Threading.SendOrPostCallback DeleteDot1XConfigurationOperationCompleted;

        public DeviceBinding(short deviceid, 
                            belnotec.DeviceCertificateCallback callback) : base(deviceid, callback ) {
                SoapVersion = SoapProtocolVersion.Soap12;
        }

        public event GetServicesCompletedEventHandler GetServicesCompleted;

        public event GetServiceCapabilitiesCompletedEventHandler GetServiceCapabilitiesCompleted;

        public event GetDeviceInformationCompletedEventHandler GetDeviceInformationCompleted;

        public event SetSystemDateAndTimeCompletedEventHandler SetSystemDateAndTimeCompleted;

        public event GetSystemDateAndTimeCompletedEventHandler GetSystemDateAndTimeCompleted;

        public event SetSystemFactoryDefaultCompletedEventHandler SetSystemFactoryDefaultCompleted;

        public event UpgradeSystemFirmwareCompletedEventHandler UpgradeSystemFirmwareCompleted;

        public event SystemRebootCompletedEventHandler SystemRebootCompleted;

        public event RestoreSystemCompletedEventHandler RestoreSystemCompleted;

        public event GetSystemBackupCompletedEventHandler GetSystemBackupCompleted;

        public event GetSystemLogCompletedEventHandler GetSystemLogCompleted;

        public event GetSystemSupportInformationCompletedEventHandler GetSystemSupportInformationCompleted;

        public event GetScopesCompletedEventHandler GetScopesCompleted;

        public event SetScopesCompletedEventHandler SetScopesCompleted;

        public event AddScopesCompletedEventHandler AddScopesCompleted;

        public event RemoveScopesCompletedEventHandler RemoveScopesCompleted;

        public event GetDiscoveryModeCompletedEventHandler GetDiscoveryModeCompleted;

        public event SetDiscoveryModeCompletedEventHandler SetDiscoveryModeCompleted;

        public event GetRemoteDiscoveryModeCompletedEventHandler GetRemoteDiscoveryModeCompleted;

        public event SetRemoteDiscoveryModeCompletedEventHandler SetRemoteDiscoveryModeCompleted;

        public event GetDPAddressesCompletedEventHandler GetDPAddressesCompleted;

        public event SetDPAddressesCompletedEventHandler SetDPAddressesCompleted;

        public event GetEndpointReferenceCompletedEventHandler GetEndpointReferenceCompleted;

        public event GetRemoteUserCompletedEventHandler GetRemoteUserCompleted;

        public event SetRemoteUserCompletedEventHandler SetRemoteUserCompleted;

        public event GetUsersCompletedEventHandler GetUsersCompleted;

        public event CreateUsersCompletedEventHandler CreateUsersCompleted;

        public event DeleteUsersCompletedEventHandler DeleteUsersCompleted;

        public event SetUserCompletedEventHandler SetUserCompleted;

        public event GetWsdlUrlCompletedEventHandler GetWsdlUrlCompleted;

        public event GetPasswordComplexityOptionsCompletedEventHandler GetPasswordComplexityOptionsCompleted;

        public event GetPasswordComplexityConfigurationCompletedEventHandler GetPasswordComplexityConfigurationCompleted;

        public event SetPasswordComplexityConfigurationCompletedEventHandler SetPasswordComplexityConfigurationCompleted;

        public event GetPasswordHistoryConfigurationCompletedEventHandler GetPasswordHistoryConfigurationCompleted;

        public event SetPasswordHistoryConfigurationCompletedEventHandler SetPasswordHistoryConfigurationCompleted;

        public event GetAuthFailureWarningOptionsCompletedEventHandler GetAuthFailureWarningOptionsCompleted;

        public event GetAuthFailureWarningConfigurationCompletedEventHandler GetAuthFailureWarningConfigurationCompleted;

        public event SetAuthFailureWarningConfigurationCompletedEventHandler SetAuthFailureWarningConfigurationCompleted;

        public event GetCapabilitiesCompletedEventHandler GetCapabilitiesCompleted;

        public event GetHostnameCompletedEventHandler GetHostnameCompleted;

        public event SetHostnameCompletedEventHandler SetHostnameCompleted;

        public event SetHostnameFromDHCPCompletedEventHandler SetHostnameFromDHCPCompleted;

        public event GetDNSCompletedEventHandler GetDNSCompleted;

        public event SetDNSCompletedEventHandler SetDNSCompleted;

        public event GetNTPCompletedEventHandler GetNTPCompleted;

        public event SetNTPCompletedEventHandler SetNTPCompleted;

        public event GetDynamicDNSCompletedEventHandler GetDynamicDNSCompleted;

        public event SetDynamicDNSCompletedEventHandler SetDynamicDNSCompleted;

        public event GetNetworkInterfacesCompletedEventHandler GetNetworkInterfacesCompleted;

        public event SetNetworkInterfacesCompletedEventHandler SetNetworkInterfacesCompleted;

        public event GetNetworkProtocolsCompletedEventHandler GetNetworkProtocolsCompleted;

        public event SetNetworkProtocolsCompletedEventHandler SetNetworkProtocolsCompleted;

        public event GetNetworkDefaultGatewayCompletedEventHandler GetNetworkDefaultGatewayCompleted;

        public event SetNetworkDefaultGatewayCompletedEventHandler SetNetworkDefaultGatewayCompleted;

        public event GetZeroConfigurationCompletedEventHandler GetZeroConfigurationCompleted;

        public event SetZeroConfigurationCompletedEventHandler SetZeroConfigurationCompleted;

        public event GetIPAddressFilterCompletedEventHandler GetIPAddressFilterCompleted;

        public event SetIPAddressFilterCompletedEventHandler SetIPAddressFilterCompleted;

        public event AddIPAddressFilterCompletedEventHandler AddIPAddressFilterCompleted;

        public event RemoveIPAddressFilterCompletedEventHandler RemoveIPAddressFilterCompleted;

        public event GetAccessPolicyCompletedEventHandler GetAccessPolicyCompleted;

        public event SetAccessPolicyCompletedEventHandler SetAccessPolicyCompleted;

        public event GetRelayOutputsCompletedEventHandler GetRelayOutputsCompleted;

        public event SetRelayOutputSettingsCompletedEventHandler SetRelayOutputSettingsCompleted;

        public event SetRelayOutputStateCompletedEventHandler SetRelayOutputStateCompleted;

        public event SendAuxiliaryCommandCompletedEventHandler SendAuxiliaryCommandCompleted;

        public event GetDot11CapabilitiesCompletedEventHandler GetDot11CapabilitiesCompleted;

        public event GetDot11StatusCompletedEventHandler GetDot11StatusCompleted;

        public event ScanAvailableDot11NetworksCompletedEventHandler ScanAvailableDot11NetworksCompleted;

        public event GetSystemUrisCompletedEventHandler GetSystemUrisCompleted;

        public event StartFirmwareUpgradeCompletedEventHandler StartFirmwareUpgradeCompleted;

        public event StartSystemRestoreCompletedEventHandler StartSystemRestoreCompleted;

        public event GetStorageConfigurationsCompletedEventHandler GetStorageConfigurationsCompleted;

        public event CreateStorageConfigurationCompletedEventHandler CreateStorageConfigurationCompleted;

        public event GetStorageConfigurationCompletedEventHandler GetStorageConfigurationCompleted;

        public event SetStorageConfigurationCompletedEventHandler SetStorageConfigurationCompleted;

        public event DeleteStorageConfigurationCompletedEventHandler DeleteStorageConfigurationCompleted;

        public event GetGeoLocationCompletedEventHandler GetGeoLocationCompleted;

        public event SetGeoLocationCompletedEventHandler SetGeoLocationCompleted;

        public event DeleteGeoLocationCompletedEventHandler DeleteGeoLocationCompleted;

        public event CreateCertificateCompletedEventHandler CreateCertificateCompleted;

        public event GetCertificatesCompletedEventHandler GetCertificatesCompleted;

        public event GetCertificatesStatusCompletedEventHandler GetCertificatesStatusCompleted;

        public event SetCertificatesStatusCompletedEventHandler SetCertificatesStatusCompleted;

        public event DeleteCertificatesCompletedEventHandler DeleteCertificatesCompleted;

        public event GetPkcs10RequestCompletedEventHandler GetPkcs10RequestCompleted;

        public event LoadCertificatesCompletedEventHandler LoadCertificatesCompleted;

        public event GetClientCertificateModeCompletedEventHandler GetClientCertificateModeCompleted;

        public event SetClientCertificateModeCompletedEventHandler SetClientCertificateModeCompleted;

        public event GetCACertificatesCompletedEventHandler GetCACertificatesCompleted;

        public event LoadCertificateWithPrivateKeyCompletedEventHandler LoadCertificateWithPrivateKeyCompleted;

        public event GetCertificateInformationCompletedEventHandler GetCertificateInformationCompleted;

        public event LoadCACertificatesCompletedEventHandler LoadCACertificatesCompleted;

        public event CreateDot1XConfigurationCompletedEventHandler CreateDot1XConfigurationCompleted;

        public event SetDot1XConfigurationCompletedEventHandler SetDot1XConfigurationCompleted;

        public event GetDot1XConfigurationCompletedEventHandler GetDot1XConfigurationCompleted;

        public event GetDot1XConfigurationsCompletedEventHandler GetDot1XConfigurationsCompleted;

        public event DeleteDot1XConfigurationCompletedEventHandler DeleteDot1XConfigurationCompleted;

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetServices", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Service")]
        public Service[] GetServices(bool IncludeCapability) {
            object[] results = this.Invoke("GetServices", new object[] {
                        IncludeCapability});
            return ((Service[])(results[0]));
        }

        public System.IAsyncResult BeginGetServices(bool IncludeCapability, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetServices", new object[] {
                        IncludeCapability}, callback, asyncState);
        }

        public Service[] EndGetServices(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((Service[])(results[0]));
        }

        public void GetServicesAsync(bool IncludeCapability) {
            this.GetServicesAsync(IncludeCapability, null);
        }

        public void GetServicesAsync(bool IncludeCapability, object userState) {
            if ((this.GetServicesOperationCompleted == null)) {
                this.GetServicesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetServicesOperationCompleted);
            }
            this.InvokeAsync("GetServices", new object[] {
                        IncludeCapability}, this.GetServicesOperationCompleted, userState);
        }

        private void OnGetServicesOperationCompleted(object arg) {
            if ((this.GetServicesCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetServicesCompleted(this, new GetServicesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetServiceCapabilities", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Capabilities")]
        public DeviceServiceCapabilities GetServiceCapabilities() {
            object[] results = this.Invoke("GetServiceCapabilities", new object[0]);
            return ((DeviceServiceCapabilities)(results[0]));
        }

        public System.IAsyncResult BeginGetServiceCapabilities(System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetServiceCapabilities", new object[0], callback, asyncState);
        }

        public DeviceServiceCapabilities EndGetServiceCapabilities(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((DeviceServiceCapabilities)(results[0]));
        }

        public void GetServiceCapabilitiesAsync() {
            this.GetServiceCapabilitiesAsync(null);
        }

        public void GetServiceCapabilitiesAsync(object userState) {
            if ((this.GetServiceCapabilitiesOperationCompleted == null)) {
                this.GetServiceCapabilitiesOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetServiceCapabilitiesOperationCompleted);
            }
            this.InvokeAsync("GetServiceCapabilities", new object[0], this.GetServiceCapabilitiesOperationCompleted, userState);
        }

        private void OnGetServiceCapabilitiesOperationCompleted(object arg) {
            if ((this.GetServiceCapabilitiesCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetServiceCapabilitiesCompleted(this, new GetServiceCapabilitiesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetDeviceInformation", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("Manufacturer")]
        public string GetDeviceInformation(out string Model, out string FirmwareVersion, out string SerialNumber, out string HardwareId) {
            object[] results = this.Invoke("GetDeviceInformation", new object[0]);
            Model = ((string)(results[1]));
            FirmwareVersion = ((string)(results[2]));
            SerialNumber = ((string)(results[3]));
            HardwareId = ((string)(results[4]));
            return ((string)(results[0]));
        }

        public System.IAsyncResult BeginGetDeviceInformation(System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetDeviceInformation", new object[0], callback, asyncState);
        }

        public string EndGetDeviceInformation(System.IAsyncResult asyncResult, out string Model, out string FirmwareVersion, out string SerialNumber, out string HardwareId) {
            object[] results = this.EndInvoke(asyncResult);
            Model = ((string)(results[1]));
            FirmwareVersion = ((string)(results[2]));
            SerialNumber = ((string)(results[3]));
            HardwareId = ((string)(results[4]));
            return ((string)(results[0]));
        }

        public void GetDeviceInformationAsync() {
            this.GetDeviceInformationAsync(null);
        }

        public void GetDeviceInformationAsync(object userState) {
            if ((this.GetDeviceInformationOperationCompleted == null)) {
                this.GetDeviceInformationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetDeviceInformationOperationCompleted);
            }
            this.InvokeAsync("GetDeviceInformation", new object[0], this.GetDeviceInformationOperationCompleted, userState);
        }

        private void OnGetDeviceInformationOperationCompleted(object arg) {
            if ((this.GetDeviceInformationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetDeviceInformationCompleted(this, new GetDeviceInformationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/SetSystemDateAndTime", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetSystemDateAndTime(SetDateTimeType DateTimeType, bool DaylightSavings, TimeZone TimeZone, DateTime UTCDateTime) {
            this.Invoke("SetSystemDateAndTime", new object[] {
                        DateTimeType,
                        DaylightSavings,
                        TimeZone,
                        UTCDateTime});
        }

        public System.IAsyncResult BeginSetSystemDateAndTime(SetDateTimeType DateTimeType, bool DaylightSavings, TimeZone TimeZone, DateTime UTCDateTime, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetSystemDateAndTime", new object[] {
                        DateTimeType,
                        DaylightSavings,
                        TimeZone,
                        UTCDateTime}, callback, asyncState);
        }

        public void EndSetSystemDateAndTime(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }

        public void SetSystemDateAndTimeAsync(SetDateTimeType DateTimeType, bool DaylightSavings, TimeZone TimeZone, DateTime UTCDateTime) {
            this.SetSystemDateAndTimeAsync(DateTimeType, DaylightSavings, TimeZone, UTCDateTime, null);
        }

        public void SetSystemDateAndTimeAsync(SetDateTimeType DateTimeType, bool DaylightSavings, TimeZone TimeZone, DateTime UTCDateTime, object userState) {
            if ((this.SetSystemDateAndTimeOperationCompleted == null)) {
                this.SetSystemDateAndTimeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetSystemDateAndTimeOperationCompleted);
            }
            this.InvokeAsync("SetSystemDateAndTime", new object[] {
                        DateTimeType,
                        DaylightSavings,
                        TimeZone,
                        UTCDateTime}, this.SetSystemDateAndTimeOperationCompleted, userState);
        }

        private void OnSetSystemDateAndTimeOperationCompleted(object arg) {
            if ((this.SetSystemDateAndTimeCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.SetSystemDateAndTimeCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/GetSystemDateAndTime", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("SystemDateAndTime")]
        public SystemDateTime GetSystemDateAndTime() {
            object[] results = this.Invoke("GetSystemDateAndTime", new object[0]);
            return ((SystemDateTime)(results[0]));
        }

        public System.IAsyncResult BeginGetSystemDateAndTime(System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("GetSystemDateAndTime", new object[0], callback, asyncState);
        }

        public SystemDateTime EndGetSystemDateAndTime(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((SystemDateTime)(results[0]));
        }

        public void GetSystemDateAndTimeAsync() {
            this.GetSystemDateAndTimeAsync(null);
        }

        public void GetSystemDateAndTimeAsync(object userState) {
            if ((this.GetSystemDateAndTimeOperationCompleted == null)) {
                this.GetSystemDateAndTimeOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetSystemDateAndTimeOperationCompleted);
            }
            this.InvokeAsync("GetSystemDateAndTime", new object[0], this.GetSystemDateAndTimeOperationCompleted, userState);
        }

        private void OnGetSystemDateAndTimeOperationCompleted(object arg) {
            if ((this.GetSystemDateAndTimeCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetSystemDateAndTimeCompleted(this, new GetSystemDateAndTimeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.onvif.org/ver10/device/wsdl/SetSystemFactoryDefault", RequestNamespace="http://www.onvif.org/ver10/device/wsdl", ResponseNamespace="http://www.onvif.org/ver10/device/wsdl", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void SetSystemFactoryDefault(FactoryDefaultType FactoryDefault) {
            this.Invoke("SetSystemFactoryDefault", new object[] {
                        FactoryDefault});
        }

        public System.IAsyncResult BeginSetSystemFactoryDefault(FactoryDefaultType FactoryDefault, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("SetSystemFactoryDefault", new object[] {
                        FactoryDefault}, callback, asyncState);
        }

        public void EndSetSystemFactoryDefault(System.IAsyncResult asyncResult) {
            this.EndInvoke(asyncResult);
        }

        public void SetSystemFactoryDefaultAsync(FactoryDefaultType FactoryDefault) {
            this.SetSystemFactoryDefaultAsync(FactoryDefault, null);
        }

        public void SetSystemFactoryDefaultAsync(FactoryDefaultType FactoryDefault, object userState) {
            if ((this.SetSystemFactoryDefaultOperationCompleted == null)) {
                this.SetSystemFactoryDefaultOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSetSystemFactoryDefaultOperationCompleted);
            }
            this.InvokeAsync("SetSystemFactoryDefault", new object[] {
                        FactoryDefault}, this.SetSystemFactoryDefaultOperationCompleted, userState);
        }

        private void OnSetSystemFactoryDefaultOperationCompleted(object arg) {
            if ((this.SetSystemFactoryDefaultCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.SetSystemFactoryDefaultCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
    }
}

#pragma warning restore 1591
