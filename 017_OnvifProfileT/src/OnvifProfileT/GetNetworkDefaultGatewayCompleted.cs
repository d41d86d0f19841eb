/*
 * Declares the handler delegate taking a sender and GetNetworkDefaultGatewayCompletedEventArgs;
 * warning 1591 is suppressed.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetNetworkDefaultGatewayCompletedEventHandler(object sender, GetNetworkDefaultGatewayCompletedEventArgs e);
}
