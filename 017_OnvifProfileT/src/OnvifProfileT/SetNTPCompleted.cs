/*
 * Declares the handler delegate taking a sender and SetNTPCompletedEventArgs; warning 1591 is
 * suppressed.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void SetNTPCompletedEventHandler(object sender, SetNTPCompletedEventArgs e);
}
