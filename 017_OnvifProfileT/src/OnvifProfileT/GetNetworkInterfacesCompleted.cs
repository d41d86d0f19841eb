/*
 * Declares the handler delegate taking a sender and GetNetworkInterfacesCompletedEventArgs, with
 * missing-doc warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetNetworkInterfacesCompletedEventHandler(object sender, GetNetworkInterfacesCompletedEventArgs e);
}
