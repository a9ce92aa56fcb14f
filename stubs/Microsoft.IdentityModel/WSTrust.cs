// Stands in for Windows Identity Foundation's WS-Trust request model and serializer
// (Microsoft.IdentityModel.Protocols.WSTrust): a token request and the serializer that writes it
// as a WS-Trust February 2005 RequestSecurityToken element.
using System.Xml;

namespace Microsoft.IdentityModel.Protocols.WSTrust
{
    /// <summary>A WS-Trust token request: what is asked (request type), for whom (AppliesTo) and which token type.</summary>
    public partial class RequestSecurityToken
    {
        public RequestSecurityToken()
        {
        }

        public RequestSecurityToken(string requestType)
        {
            RequestType = requestType;
        }

        public string RequestType { get; set; }

        public string TokenType { get; set; }

        /// <summary>The address of the relying party the token is for.</summary>
        public string AppliesTo { get; set; }
    }

    /// <summary>The state of one serialization (a new one is made for every write).</summary>
    public partial class WSTrustSerializationContext
    {
    }

    /// <summary>Writes a token request as WS-Trust (February 2005) XML.</summary>
    public partial class WSTrustRequestSerializer
    {
        public const string TrustNamespace = "http://schemas.xmlsoap.org/ws/2005/02/trust";

        public const string PolicyNamespace = "http://schemas.xmlsoap.org/ws/2004/09/policy";

        public const string AddressingNamespace = "http://www.w3.org/2005/08/addressing";

        public virtual void WriteXml(RequestSecurityToken request, XmlWriter writer, WSTrustSerializationContext context)
        {
            writer.WriteStartElement("t", "RequestSecurityToken", TrustNamespace);
            if (!string.IsNullOrEmpty(request.AppliesTo))
            {
                writer.WriteStartElement("wsp", "AppliesTo", PolicyNamespace);
                writer.WriteStartElement("wsa", "EndpointReference", AddressingNamespace);
                writer.WriteElementString("wsa", "Address", AddressingNamespace, request.AppliesTo);
                writer.WriteEndElement();
                writer.WriteEndElement();
            }
            if (!string.IsNullOrEmpty(request.TokenType))
            {
                writer.WriteElementString("t", "TokenType", TrustNamespace, request.TokenType);
            }
            if (!string.IsNullOrEmpty(request.RequestType))
            {
                writer.WriteElementString("t", "RequestType", TrustNamespace, request.RequestType);
            }
            writer.WriteEndElement();
        }
    }
}

namespace Microsoft.IdentityModel.Protocols.WSTrust.Bindings
{
    /// <summary>The base of the WS-Trust bindings (the binding settings themselves are not used here).</summary>
    public abstract partial class WSTrustBindingBase : System.ServiceModel.Channels.Binding
    {
    }
}
