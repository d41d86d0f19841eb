/*
 * Declares the handler delegate taking a sender and SetNetworkInterfacesCompletedEventArgs, with
 * missing-doc warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void SetNetworkInterfacesCompletedEventHandler(object sender, SetNetworkInterfacesCompletedEventArgs e);
}
