/*
 * Declares the handler delegate taking a sender and GetWsdlUrlCompletedEventArgs; warning 1591 is
 * suppressed.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetWsdlUrlCompletedEventHandler(object sender, GetWsdlUrlCompletedEventArgs e);
}
