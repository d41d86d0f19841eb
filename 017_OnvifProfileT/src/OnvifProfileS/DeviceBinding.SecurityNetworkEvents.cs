#pragma warning disable 1591

namespace OnvifProfileS
{
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    
    public partial class DeviceBinding : cOnvifClientProtocol {
        
        /// <summary>
        /// add and remove must name the same member; if they differed, a handler could be
        /// subscribed through this event but never unsubscribed through it.
        /// </summary>
        public event GetUsersCompletedEventHandler GetUsersCompleted {
            add { ey += value; }
            remove { ey -= value; }
        }
        
        /// <summary>
        /// The members run in sequence ey, ez, fa and onward; two events pointing at one member
        /// would mix their subscriptions.
        /// </summary>
        public event CreateUsersCompletedEventHandler CreateUsersCompleted {
            add { ez += value; }
            remove { ez -= value; }
        }
        
        public event DeleteUsersCompletedEventHandler DeleteUsersCompleted {
            add { fa += value; }
            remove { fa -= value; }
        }
        
        public event SetUserCompletedEventHandler SetUserCompleted {
            add { fb += value; }
            remove { fb -= value; }
        }
        
        public event GetWsdlUrlCompletedEventHandler GetWsdlUrlCompleted {
            add { fc += value; }
            remove { fc -= value; }
        }
        
        public event GetCapabilitiesCompletedEventHandler GetCapabilitiesCompleted {
            add { fd += value; }
            remove { fd -= value; }
        }

        /// <summary>
        /// Get and Set pairs such as GetHostname and SetHostname keep separate members, fe and ff,
        /// so subscribing to one leaves the other unchanged.
        /// </summary>
        public event GetHostnameCompletedEventHandler GetHostnameCompleted {
            add { fe += value; }
            remove { fe -= value; }
        }

        public event SetHostnameCompletedEventHandler SetHostnameCompleted {
            add { ff += value; }
            remove { ff -= value; }
        }

        public event GetDNSCompletedEventHandler GetDNSCompleted {
            add { fg += value; }
            remove { fg -= value; }
        }

        public event SetDNSCompletedEventHandler SetDNSCompleted {
            add { fh += value; }
            remove { fh -= value; }
        }

        public event GetNTPCompletedEventHandler GetNTPCompleted {
            add { fi += value; }
            remove { fi -= value; }
        }

        public event SetNTPCompletedEventHandler SetNTPCompleted {
            add { fj += value; }
            remove { fj -= value; }
        }

        public event GetDynamicDNSCompletedEventHandler GetDynamicDNSCompleted {
            add { fk += value; }
            remove { fk -= value; }
        }

        public event SetDynamicDNSCompletedEventHandler SetDynamicDNSCompleted {
            add { fl += value; }
            remove { fl -= value; }
        }

        public event GetNetworkInterfacesCompletedEventHandler GetNetworkInterfacesCompleted {
            add { fm += value; }
            remove { fm -= value; }
        }

        public event SetNetworkInterfacesCompletedEventHandler SetNetworkInterfacesCompleted {
            add { fn += value; }
            remove { fn -= value; }
        }

        public event GetNetworkProtocolsCompletedEventHandler GetNetworkProtocolsCompleted {
            add { fo += value; }
            remove { fo -= value; }
        }

        public event SetNetworkProtocolsCompletedEventHandler SetNetworkProtocolsCompleted {
            add { fp += value; }
            remove { fp -= value; }
        }

        public event GetNetworkDefaultGatewayCompletedEventHandler GetNetworkDefaultGatewayCompleted {
            add { fq += value; }
            remove { fq -= value; }
        }

        public event SetNetworkDefaultGatewayCompletedEventHandler SetNetworkDefaultGatewayCompleted {
            add { fr += value; }
            remove { fr -= value; }
        }

        public event GetZeroConfigurationCompletedEventHandler GetZeroConfigurationCompleted {
            add { fs += value; }
            remove { fs -= value; }
        }

        public event SetZeroConfigurationCompletedEventHandler SetZeroConfigurationCompleted {
            add { ft += value; }
            remove { ft -= value; }
        }

        /// <summary>
        /// The four IP address filter events use fu, fv, fw and fx, one each, so adding a handler
        /// to AddIPAddressFilterCompleted leaves RemoveIPAddressFilterCompleted untouched.
        /// </summary>
        public event GetIPAddressFilterCompletedEventHandler GetIPAddressFilterCompleted {
            add { fu += value; }
            remove { fu -= value; }
        }

        public event SetIPAddressFilterCompletedEventHandler SetIPAddressFilterCompleted {
            add { fv += value; }
            remove { fv -= value; }
        }

        public event AddIPAddressFilterCompletedEventHandler AddIPAddressFilterCompleted {
            add { fw += value; }
            remove { fw -= value; }
        }

        public event RemoveIPAddressFilterCompletedEventHandler RemoveIPAddressFilterCompleted {
            add { fx += value; }
            remove { fx -= value; }
        }

        public event GetAccessPolicyCompletedEventHandler GetAccessPolicyCompleted {
            add { fy += value; }
            remove { fy -= value; }
        }

        /// <summary>
        /// The sequence ends here at fz; an event added to this list would need a member that no
        /// other event here uses.
        /// </summary>
        public event SetAccessPolicyCompletedEventHandler SetAccessPolicyCompleted {
            add { fz += value; }
            remove { fz -= value; }
        }
    }
}

#pragma warning restore 1591
