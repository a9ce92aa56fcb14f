/*
 * Builds an XML message envelope. GetMessage puts three parts under a ClientMessage root: a Header
 * with a new MessageId GUID, a namespace and version, then a Body wrapping the subclass's job
 * element, then a Footer with a reserved Signature. Subclasses supply only GetJobElement and the
 * message type passed to the constructor.
 */
using System;
using System.Xml.Linq;

namespace Pelvera.SPInsight.Core.Communication
{
	public abstract class ClientMessage
	{
		public ClientMessageType _messageType;

		protected abstract XElement GetJobElement();

		public ClientMessage(ClientMessageType messageType)
		{
			_messageType = messageType;
		}

		public ClientMessageType MessageType
		{
			get { return _messageType; }
		}

		public XElement GetMessage()
		{
			// Because the header is built on every call, calling GetMessage twice gives two
			// different MessageId values.
			XElement message = new XElement("ClientMessage",
									GetHeaderElement(),
									GetJobElementWithBodyTag(),
									GetFooterElement());
			return message;
		}

		protected XElement GetHeaderElement()
		{
			XElement header = new XElement("Header",
									new XElement("MessageId", Guid.NewGuid()),
									new XElement("Namespace", "https://timer.pelvera-services.com"),
									new XElement("Version", "1.0.0"));
			return header;
		}

		protected XElement GetJobElementWithBodyTag()
		{
			XElement body = new XElement("Body",
									this.GetJobElement());
			return body;
		}

		protected XElement GetFooterElement()
		{
			XElement footer = new XElement("Footer",
									new XElement("Signature", "Reserved"));
			return footer;
		}
	}
}
