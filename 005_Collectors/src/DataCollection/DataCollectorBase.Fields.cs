using AgentCore;

namespace DataCollection
{
	internal abstract partial class DataCollectorBase
	{
		/// <summary>The request manager of the job this collector runs for.</summary>
		private ReportRequestManager manager;

		/// <summary>The SharePoint object whose element is being written.</summary>
		protected object CurrentObject;

		/// <summary>The client's callback channel, under the name some collectors use.</summary>
		protected Pelvera.SPInsight.Core.Communication.IBroadcastServiceCallback NotificationSender
		{
			get { return this.BroadcastCallback; }
		}
	}
}
