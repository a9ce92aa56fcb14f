/*
 * Heartbeat job handler whose OnReceiving returns at once, so executing it does nothing. Only the
 * base class's OnEnter and OnExit logging has any effect.
 */
using Pelvera.Windows.Application.Logging;
using System;
using System.Xml.XPath;
using Pelvera.SPInsight.Core.Communication;

namespace Pelvera.SPInsight.Core.JobHandlers
{
	internal sealed class HeartbeatResponseHandler : JobHandlerBase
	{
		public HeartbeatResponseHandler(Guid jobId, ClientMessage jobMessage) : base(jobId, jobMessage)
		{ }

		protected override void OnReceiving(XPathDocument document)
		{
			return;
		}
	}
}
