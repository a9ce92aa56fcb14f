/*
 * Bundles a URL, a root-web flag and an integer job id into internal fields, which the constructor
 * fills straight from its three arguments.
 */
using Pelvera.Windows.Application.Logging;
using System.Xml.Serialization;

namespace Pelvera.SPInsight.Core.Communication
{
	public class ActivityLogField
	{
		internal bool _isRootWeb;
		internal string _url;
		internal int _jobId;

		public ActivityLogField(string Url, bool isRootWeb, int jobId)
		{
			_url = Url;
			_isRootWeb = isRootWeb;
			_jobId = jobId;
		}
	}
}
