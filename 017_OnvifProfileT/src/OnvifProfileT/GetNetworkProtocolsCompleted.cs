/*
 * Declares the handler delegate taking a sender and GetNetworkProtocolsCompletedEventArgs; warning
 * 1591 is suppressed.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetNetworkProtocolsCompletedEventHandler(object sender, GetNetworkProtocolsCompletedEventArgs e);
}
