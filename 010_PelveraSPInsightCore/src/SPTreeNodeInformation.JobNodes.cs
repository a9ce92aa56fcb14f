namespace Pelvera.SPInsight.Core
{
	using System.Collections.Generic;
	using Pelvera.SPInsight.Core.Models;
	using Pelvera.SPInsight.Core.Models.DataModels;

	/// <summary>
	/// A compare job's node: its id, its job type and options, and the webs, lists, list items and
	/// subwebs loaded for it.
	/// </summary>
	public partial class SPTreeNodeInformation
	{
		public string ID { get; set; }

		public SPJobType JobType { get; set; }

		public ComparisonOption ComparisonOption { get; set; } = new ComparisonOption();

		public List<SPJobNode<Web>> Webs { get; set; } = new List<SPJobNode<Web>>();

		public List<SPJobNode<SPJobNodeContent>> Lists { get; set; } = new List<SPJobNode<SPJobNodeContent>>();

		public List<SPJobNode<SPJobNodeContent>> ListItems { get; set; } = new List<SPJobNode<SPJobNodeContent>>();

		public List<SPJobNode<SPJobNodeContent>> ListWebs { get; set; } = new List<SPJobNode<SPJobNodeContent>>();
	}
}
