/*
 * Base for job handlers. It stores a job GUID and the related ClientMessage, logs both in OnEnter
 * and OnExit through the active error log writer, and hands OnExecute to the subclass's
 * OnReceiving.
 */
using Pelvera.Windows.Application.Logging;
using System;
using System.Xml.XPath;
using Pelvera.SPInsight.Core.Communication;

namespace Pelvera.SPInsight.Core.JobHandlers
{
	internal abstract class JobHandlerBase : IJobHandler
	{
		protected ClientMessage _jobMessage;
		protected abstract void OnReceiving(XPathDocument document);

		protected Guid _jobId = Guid.Empty;
		protected JobHandlerBase(Guid jobId, ClientMessage jobMessage)
		{
			_jobId = jobId;
			_jobMessage = jobMessage;
		}

		public virtual void OnEnter()
		{
			// This reads _jobMessage.MessageType, so a handler built with a null message throws
			// here.
			ErrorLog.ActiveErrorLogWriter.WriteToLog("JobHandlerBase",
				"OnEnter",
				_jobId.ToString(), _jobMessage.MessageType.ToString());
		}

		/// <summary>
		/// OnExecute is not virtual, so subclasses change execution only through OnReceiving.
		/// </summary>
		public void OnExecute(XPathDocument document)
		{
			this.OnReceiving(document);
		}

		public virtual void OnExit()
		{
			ErrorLog.ActiveErrorLogWriter.WriteToLog("JobHandlerBase",
				"OnExit",
				_jobId.ToString(), _jobMessage.MessageType.ToString());
		}
	}
}
