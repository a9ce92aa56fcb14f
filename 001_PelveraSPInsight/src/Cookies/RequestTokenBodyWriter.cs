using System;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Security;
using System.Xml;
using System.Xml.Serialization;
using Microsoft.IdentityModel;
using Microsoft.IdentityModel.Protocols.WSTrust;
using Microsoft.IdentityModel.Protocols.WSTrust.Bindings;

namespace Cookies
{
    /// <summary>
    /// A message body that writes a WS-Trust RequestSecurityToken through the given serializer when
    /// the message body is written.
    /// </summary>
    internal class RequestTokenBodyWriter : BodyWriter
    {
        readonly WSTrustRequestSerializer serializer = null;
        readonly RequestSecurityToken rst;
        /// <summary>
        /// It passes isBuffered false to BodyWriter. A null serializer is rejected here, but rst is
        /// not checked.
        /// </summary>
        public RequestTokenBodyWriter(WSTrustRequestSerializer serializer, RequestSecurityToken rst) : base(false)
        {
            if (serializer == null)
            {
                throw new ArgumentNullException("serializer");
            }
            this.serializer = serializer;
            this.rst = rst;
        }

        protected override void OnWriteBodyContents(XmlDictionaryWriter writer)
        {
            // A new serialization context is created for every write.
            this.serializer.WriteXml(this.rst, writer, new WSTrustSerializationContext());
        }
    }
}
