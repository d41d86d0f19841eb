/*
 * Declares the handler delegate taking a sender and GetRemoteUserCompletedEventArgs; warning 1591
 * is suppressed.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetRemoteUserCompletedEventHandler(object sender, GetRemoteUserCompletedEventArgs e);
}
