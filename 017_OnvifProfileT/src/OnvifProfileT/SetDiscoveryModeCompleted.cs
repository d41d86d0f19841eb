/*
 * Declares the handler delegate taking a sender and SetDiscoveryModeCompletedEventArgs; warning
 * 1591 is suppressed.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void SetDiscoveryModeCompletedEventHandler(object sender, SetDiscoveryModeCompletedEventArgs e);
}
