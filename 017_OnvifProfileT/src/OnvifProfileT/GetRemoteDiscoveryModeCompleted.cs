/*
 * Declares the handler delegate taking a sender and GetRemoteDiscoveryModeCompletedEventArgs, with
 * missing-doc warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetRemoteDiscoveryModeCompletedEventHandler(object sender, GetRemoteDiscoveryModeCompletedEventArgs e);
}
