/*
 * Declares the handler delegate taking a sender and GetHostnameCompletedEventArgs; warning 1591 is
 * suppressed.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetHostnameCompletedEventHandler(object sender, GetHostnameCompletedEventArgs e);
}
