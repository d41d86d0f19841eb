/*
 * Declares the handler delegate taking a sender and SetDNSCompletedEventArgs, with missing-doc
 * warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void SetDNSCompletedEventHandler(object sender, SetDNSCompletedEventArgs e);
}
