using System;
using System.ServiceModel;
using Pelvera.Windows.Application.Logging;
using System.Xml.XPath;
using System.Web;
using Pelvera.Windows.Management;
using System.Linq.Expressions;
using Pelvera.SPInsight.Core.JobHandlers;

namespace Pelvera.SPInsight.Core.Communication
{
	public partial class BroadcastServiceCallback : IBroadcastServiceCallback, IDisposable
	{
	}
}
