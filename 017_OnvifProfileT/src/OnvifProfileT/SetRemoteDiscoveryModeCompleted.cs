/*
 * Declares the handler delegate taking a sender and SetRemoteDiscoveryModeCompletedEventArgs, with
 * missing-doc warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void SetRemoteDiscoveryModeCompletedEventHandler(object sender, SetRemoteDiscoveryModeCompletedEventArgs e);
}
