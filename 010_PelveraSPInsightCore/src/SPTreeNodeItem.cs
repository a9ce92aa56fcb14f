namespace Pelvera.SPInsight.Core
{
	using System.Collections.Generic;

	/// <summary>
	/// One object of a compare tree category (a site collection, web, list or feature of one
	/// scan job), with the category nodes shown beneath it.
	/// </summary>
	public class SPTreeNodeItem
	{
		public string ID { get; set; }

		public string Title { get; set; }

		public int JobId { get; set; }

		public List<SPTreeNodeInformation> Child { get; set; } = new List<SPTreeNodeInformation>();
	}
}
