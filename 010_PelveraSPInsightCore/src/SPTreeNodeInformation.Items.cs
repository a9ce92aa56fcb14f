namespace Pelvera.SPInsight.Core
{
	using System.Collections.Generic;

	/// <summary>
	/// The objects of a compare tree category, of every compared job.
	/// </summary>
	public partial class SPTreeNodeInformation
	{
		public List<SPTreeNodeItem> Items { get; set; } = new List<SPTreeNodeItem>();
	}
}
