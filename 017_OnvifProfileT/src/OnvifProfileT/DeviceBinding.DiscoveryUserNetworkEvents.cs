using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace OnvifProfileT
{
    using System.Xml.Schema;
    using System.Web.Services.Description;
    using System.Xml.Serialization;

    #pragma warning disable 1591

    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="DeviceBinding", Namespace="http://www.onvif.org/ver10/device/wsdl")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DeviceEntity))]
    public partial class DeviceBinding : cOnvifClientProtocol {
        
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
    }
}
