/*
 * Declares the handler delegate taking a sender and SetRemoteUserCompletedEventArgs; warning 1591
 * is suppressed.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void SetRemoteUserCompletedEventHandler(object sender, SetRemoteUserCompletedEventArgs e);
}
