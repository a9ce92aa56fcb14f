using System;
using System.ServiceModel;
using Pelvera.Windows.Application.Logging;
using System.Xml.XPath;
using Pelvera.Windows.Management.HealthMonitoring.CommunicationManager;
using System.Web;
using Pelvera.Windows.Management;
using System.Linq.Expressions;
using Pelvera.SPInsight.Core.DataContracts;
using Pelvera.SPInsight.Core.DataContracts.Diagnostics;
using Pelvera.SPInsight.Core.DataContracts.Notification;
using Pelvera.SPInsight.Core.DataContracts.ScheduledJob;
using Pelvera.SPInsight.Core.JobHandlers;

namespace Pelvera.SPInsight.Core.Communication
{
	public partial class BroadcastServiceCallback : IBroadcastServiceCallback, IDisposable
	{
	}
}
