namespace BririVan
{
    /// <summary>
    /// A request received by the broadcast service, queued on the thread pool together with the
    /// callback channel of the client that sent it.
    /// </summary>
    internal class CallbackRequest<TStream, TProxy>
    {
        internal CallbackRequest(TStream requestStream, TProxy proxy)
        {
            RequestStream = requestStream;
            Proxy = proxy;
        }

        internal TStream RequestStream { get; private set; }

        internal TProxy Proxy { get; private set; }
    }
}
