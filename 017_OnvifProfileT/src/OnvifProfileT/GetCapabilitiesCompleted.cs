/*
 * Declares the handler delegate taking a sender and GetCapabilitiesCompletedEventArgs; warning
 * 1591 is suppressed.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetCapabilitiesCompletedEventHandler(object sender, GetCapabilitiesCompletedEventArgs e);
}
