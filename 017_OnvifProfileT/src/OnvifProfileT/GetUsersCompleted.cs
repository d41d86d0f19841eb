/*
 * Declares the handler delegate taking a sender and GetUsersCompletedEventArgs, with missing-doc
 * warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetUsersCompletedEventHandler(object sender, GetUsersCompletedEventArgs e);
}
