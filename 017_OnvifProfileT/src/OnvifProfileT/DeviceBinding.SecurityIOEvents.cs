/*
 * Declares the completion events for the device client's asynchronous network gateway,
 * zero-configuration, IP address filter, access policy, certificate, client certificate mode,
 * relay output, auxiliary command and 802.1X operations. Each field is a multicast event that
 * callers subscribe to before they start the matching XxxAsync call. The system operation
 * callbacks in DeviceBinding raise their event only when a handler is attached, so a call started
 * with nothing subscribed finishes without any notice.
 */
namespace OnvifProfileT {
    public partial class DeviceBinding : cOnvifClientProtocol{
        
        public event SetNetworkDefaultGatewayCompletedEventHandler SetNetworkDefaultGatewayCompleted;

        public event GetZeroConfigurationCompletedEventHandler GetZeroConfigurationCompleted;

        public event SetZeroConfigurationCompletedEventHandler SetZeroConfigurationCompleted;

        /// <summary>
        /// The four IP address filter events are separate, so getting, replacing, adding and
        /// removing filters each report only to their own subscribers.
        /// </summary>
        public event GetIPAddressFilterCompletedEventHandler GetIPAddressFilterCompleted;

        public event SetIPAddressFilterCompletedEventHandler SetIPAddressFilterCompleted;

        public event AddIPAddressFilterCompletedEventHandler AddIPAddressFilterCompleted;

        public event RemoveIPAddressFilterCompletedEventHandler RemoveIPAddressFilterCompleted;

        public event GetAccessPolicyCompletedEventHandler GetAccessPolicyCompleted;

        public event SetAccessPolicyCompletedEventHandler SetAccessPolicyCompleted;

        /// <summary>
        /// Certificate events run from here through LoadCACertificatesCompleted; a handler attached
        /// to one of them fires only for that operation, not for any other certificate call.
        /// </summary>
        public event CreateCertificateCompletedEventHandler CreateCertificateCompleted;

        public event GetCertificatesCompletedEventHandler GetCertificatesCompleted;

        public event GetCertificatesStatusCompletedEventHandler GetCertificatesStatusCompleted;

        public event SetCertificatesStatusCompletedEventHandler SetCertificatesStatusCompleted;

        public event DeleteCertificatesCompletedEventHandler DeleteCertificatesCompleted;

        public event GetPkcs10RequestCompletedEventHandler GetPkcs10RequestCompleted;

        public event LoadCertificatesCompletedEventHandler LoadCertificatesCompleted;

        public event GetClientCertificateModeCompletedEventHandler GetClientCertificateModeCompleted;

        public event SetClientCertificateModeCompletedEventHandler SetClientCertificateModeCompleted;

        /// <summary>
        /// Reading relay outputs, changing their settings and switching their state each complete
        /// through a separate event.
        /// </summary>
        public event GetRelayOutputsCompletedEventHandler GetRelayOutputsCompleted;

        public event SetRelayOutputSettingsCompletedEventHandler SetRelayOutputSettingsCompleted;

        public event SetRelayOutputStateCompletedEventHandler SetRelayOutputStateCompleted;

        public event SendAuxiliaryCommandCompletedEventHandler SendAuxiliaryCommandCompleted;

        public event GetCACertificatesCompletedEventHandler GetCACertificatesCompleted;

        public event LoadCertificateWithPrivateKeyCompletedEventHandler LoadCertificateWithPrivateKeyCompleted;

        public event GetCertificateInformationCompletedEventHandler GetCertificateInformationCompleted;

        public event LoadCACertificatesCompletedEventHandler LoadCACertificatesCompleted;

        /// <summary>
        /// Handlers attached here are never called by the other events in this class; each
        /// completion goes to the single event named after its operation.
        /// </summary>
        public event CreateDot1XConfigurationCompletedEventHandler CreateDot1XConfigurationCompleted;
    }
}
