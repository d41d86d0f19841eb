/*
 * Declares the handler delegate taking a sender and SetUserCompletedEventArgs, with missing-doc
 * warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void SetUserCompletedEventHandler(object sender, SetUserCompletedEventArgs e);
}
