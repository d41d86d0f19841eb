/*
 * Declares the handler delegate taking a sender and SetNetworkProtocolsCompletedEventArgs; warning
 * 1591 is suppressed.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void SetNetworkProtocolsCompletedEventHandler(object sender, SetNetworkProtocolsCompletedEventArgs e);
}
