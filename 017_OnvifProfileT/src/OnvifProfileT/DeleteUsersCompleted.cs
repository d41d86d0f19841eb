/*
 * Declares the handler delegate taking a sender and DeleteUsersCompletedEventArgs, with
 * missing-doc warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void DeleteUsersCompletedEventHandler(object sender, DeleteUsersCompletedEventArgs e);
}
