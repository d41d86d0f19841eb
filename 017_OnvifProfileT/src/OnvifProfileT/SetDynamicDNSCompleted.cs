/*
 * Declares the handler delegate taking a sender and SetDynamicDNSCompletedEventArgs, with
 * missing-doc warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void SetDynamicDNSCompletedEventHandler(object sender, SetDynamicDNSCompletedEventArgs e);
}
