/*
 * Declares the handler delegate taking a sender and CreateUsersCompletedEventArgs; missing-XML-doc
 * warning 1591 is silenced.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void CreateUsersCompletedEventHandler(object sender, CreateUsersCompletedEventArgs e);
}
