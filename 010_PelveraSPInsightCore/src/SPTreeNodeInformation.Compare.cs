namespace Pelvera.SPInsight.Core
{
	using System.Drawing;

	/// <summary>
	/// The compare tree's category nodes (site columns, features, lists...): their title, the
	/// address that names the category, its node type and its icon.
	/// </summary>
	public partial class SPTreeNodeInformation
	{
		public SPTreeNodeInformation()
		{
		}

		public SPTreeNodeInformation(string title, string url, SPTreeNodeType type, bool isPrimary, Image image)
		{
			Title = title;
			Url = url;
			SPTreeNodeType = type;
			IsPrimary = isPrimary;
			Image = image;
		}

		public string Title { get; set; }

		public string Url { get; set; }

		public SPTreeNodeType SPTreeNodeType { get; set; }

		public Image Image { get; set; }
	}
}
