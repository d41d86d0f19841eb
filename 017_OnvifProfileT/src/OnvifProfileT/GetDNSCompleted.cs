/*
 * Declares the handler delegate taking a sender and GetDNSCompletedEventArgs, with missing-doc
 * warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetDNSCompletedEventHandler(object sender, GetDNSCompletedEventArgs e);
}
