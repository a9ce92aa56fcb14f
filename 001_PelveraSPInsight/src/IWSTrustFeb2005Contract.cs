/*
 * WCF service contract for the WS-Trust February 2005 Issue request, exchanged as raw Message
 * objects so that callers build and read the SOAP bodies themselves.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace Pelvera.SPInsight
{
    [ServiceContract()]
    public interface IWSTrustFeb2005Contract
    {
        /// <summary>
        /// AsyncPattern pairs this with EndIssue, and EncryptAndSign makes the binding both encrypt
        /// and sign the exchange.
        /// </summary>
        [OperationContract(AsyncPattern = true,
            Action = "http://schemas.xmlsoap.org/ws/2005/02/trust/RST/Issue",
            ReplyAction="http://schemas.xmlsoap.org/ws/2005/02/trust/RSTR/Issue",
            ProtectionLevel = System.Net.Security.ProtectionLevel.EncryptAndSign)]
        IAsyncResult BeginIssue(System.ServiceModel.Channels.Message request, AsyncCallback callback, Object state);
        System.ServiceModel.Channels.Message EndIssue(IAsyncResult asyncResult);
    }
}
