/*
 * Declares the handler delegate taking a sender and GetNTPCompletedEventArgs, with missing-doc
 * warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetNTPCompletedEventHandler(object sender, GetNTPCompletedEventArgs e);
}
