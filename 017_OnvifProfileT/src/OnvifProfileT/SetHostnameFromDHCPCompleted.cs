/*
 * Declares the handler delegate taking a sender and SetHostnameFromDHCPCompletedEventArgs, with
 * missing-doc warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void SetHostnameFromDHCPCompletedEventHandler(object sender, SetHostnameFromDHCPCompletedEventArgs e);
}
