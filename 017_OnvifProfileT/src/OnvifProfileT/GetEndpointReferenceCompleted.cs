/*
 * Declares the handler delegate taking a sender and GetEndpointReferenceCompletedEventArgs, with
 * missing-doc warnings off.
 */
namespace OnvifProfileT
{
    #pragma warning disable 1591

    public delegate void GetEndpointReferenceCompletedEventHandler(object sender, GetEndpointReferenceCompletedEventArgs e);
}
