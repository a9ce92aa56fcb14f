/*
 * Wraps a WCF channel for the IWSTrustFeb2005Contract contract. The constructor passes the binding
 * and endpoint to ClientBase, and BeginIssue and EndIssue forward each request straight to the
 * channel. Callers use them as a pair: EndIssue takes the IAsyncResult that BeginIssue returned.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace Pelvera.SPInsight
{
    //creating a wcf client to support authentication
    class WSTrustFeb2005ContractClient : ClientBase<IWSTrustFeb2005Contract>, IWSTrustFeb2005Contract
    {

        public WSTrustFeb2005ContractClient(Binding binding, EndpointAddress remoteAddress)
            : base(binding, remoteAddress)
        {

        }
        public System.IAsyncResult BeginIssue(System.ServiceModel.Channels.Message request, System.AsyncCallback callback, object state)
        {
            return base.Channel.BeginIssue(request, callback, state);
        }

        public System.ServiceModel.Channels.Message EndIssue(System.IAsyncResult asyncResult)
        {
            return base.Channel.EndIssue(asyncResult);
        }
    }
}
