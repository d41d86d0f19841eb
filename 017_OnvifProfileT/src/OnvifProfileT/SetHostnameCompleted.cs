/*
 * Declares the handler delegate taking a sender and SetHostnameCompletedEventArgs; warning 1591 is
 * suppressed.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void SetHostnameCompletedEventHandler(object sender, SetHostnameCompletedEventArgs e);
}
