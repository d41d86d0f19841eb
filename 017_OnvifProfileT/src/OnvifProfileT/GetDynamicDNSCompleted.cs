/*
 * Declares the handler delegate taking a sender and GetDynamicDNSCompletedEventArgs; warning 1591
 * is suppressed.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetDynamicDNSCompletedEventHandler(object sender, GetDynamicDNSCompletedEventArgs e);
}
