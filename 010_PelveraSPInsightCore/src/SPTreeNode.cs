namespace Pelvera.SPInsight.Core
{
	#region Namespaces

	using System;
	using System.Windows.Forms;
	using System.Collections.Generic;

	#endregion

	/// <summary>
	/// Common class for maintaining the tree node properties across the application.
	/// </summary>
	public class SPTreeNode: TreeNode, ICloneable
	{
		#region Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="SPTreeNode"/> class.
		/// </summary>
		public SPTreeNode()
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="SPTreeNode"/> class.
		/// </summary>
		/// <param name="spNode">The sp node.</param>
		public SPTreeNode(SPTreeNode spNode)
		{
			// Defaults are set first, then overwritten by the copied values below.
			InitiateBase();
			BackColor = spNode.BackColor;
			Checked = spNode.Checked;
			ContextMenu = spNode.ContextMenu;
			ContextMenuStrip = spNode.ContextMenuStrip;
			ForeColor = spNode.ForeColor;
			ImageIndex = spNode.ImageIndex;
			ImageKey = spNode.ImageKey;
			Name = spNode.Name;
			NodeFont = spNode.NodeFont;
			SelectedImageIndex = spNode.SelectedImageIndex;
			SelectedImageKey = spNode.SelectedImageKey;
			StateImageIndex = spNode.StateImageIndex;
			StateImageKey = spNode.StateImageKey;
			// Tag, menus and font are copied by reference, so the clone shares those objects with
			// the source.
			Tag = spNode.Tag;
			Text = spNode.Text;
			ToolTipText = spNode.ToolTipText;
			JobId = spNode.JobId;
			UniqueId = spNode.UniqueId;
			Type = spNode.Type;
			Family = spNode.Family;
			// Child nodes are not copied, so the clone is a single node without a subtree.
			IsContainer = spNode.IsContainer;
		}

		#endregion

		#region Base methods

		/// <summary>
		/// Initiates the member variables.
		/// </summary>
		private void InitiateBase()
		{
			JobId = 0;
			// A null UniqueId means no id has been given; 0 would be a real id.
			UniqueId = null;
		}

		#endregion Base methods

		#region "Properties"

		public int JobId
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the unique id.
		/// </summary>
		/// <value>The unique id.</value>
		public int? UniqueId
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the type.
		/// </summary>
		/// <value>The type.</value>
		public SPTreeNodeType Type
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the family.
		/// </summary>
		/// <value>The family.</value>
		public SPVersionFamily Family
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets a value indicating whether this instance is container.
		/// </summary>
		/// <value><c>true</c> if this instance is container; otherwise, <c>false</c>.</value>
		public bool IsContainer
		{
			get;
			set;
		}

		#endregion

		#region ICloneable implementation

		/// <summary>
		/// Creates a new object that is a copy of the current instance.
		/// </summary>
		/// <returns>A new object that is a copy of this instance.</returns>
		public override object Clone()
		{
			// Uses the copy constructor so the SharePoint-specific properties carry over along
			// with the TreeNode ones.
			return new SPTreeNode(this);
		}

		#endregion
	}

	/// <summary>
	/// Common class for maintaining the tree node properties across the application.
	/// </summary>
	public class SPCompareTreeNode : TreeNode, ICloneable
	{
		#region Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="SPCompareTreeNode"/> class.
		/// </summary>
		public SPCompareTreeNode()
		{ }

		/// <summary>
		/// Initializes a new instance of the <see cref="SPCompareTreeNode"/> class.
		/// </summary>
		/// <param name="spNode">The sp node.</param>
		public SPCompareTreeNode(SPCompareTreeNode spNode)
		{
			BackColor = spNode.BackColor;
			Checked = spNode.Checked;
			ContextMenu = spNode.ContextMenu;
			ContextMenuStrip = spNode.ContextMenuStrip;
			ForeColor = spNode.ForeColor;
			ImageIndex = spNode.ImageIndex;
			ImageKey = spNode.ImageKey;
			Name = spNode.Name;
			NodeFont = spNode.NodeFont;
			SelectedImageIndex = spNode.SelectedImageIndex;
			SelectedImageKey = spNode.SelectedImageKey;
			StateImageIndex = spNode.StateImageIndex;
			StateImageKey = spNode.StateImageKey;
			Tag = spNode.Tag;
			Text = spNode.Text;
			ToolTipText = spNode.ToolTipText;
			// The list is shared, not copied, so adding entries through the clone also changes the
			// source node.
			Informations = spNode.Informations;
			Type = spNode.Type;
		}

		#endregion


		/// <summary>
		/// Gets or sets the informations.
		/// </summary>
		/// <value>The informations.</value>
		public List<SPTreeNodeInformation> Informations
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the type.
		/// </summary>
		/// <value>The type.</value>
		public SPTreeNodeType Type
		{
			get;
			set;
		}

		#region ICloneable implementation

		/// <summary>
		/// Creates a new object that is a copy of the current instance.
		/// </summary>
		/// <returns>A new object that is a copy of this instance.</returns>
		public override object Clone()
		{
			return new SPCompareTreeNode(this);
		}

		#endregion
	}

	/// <summary>
	/// One entry per source that a comparison node stands for. Unlike SPTreeNode, UniqueId here
	/// cannot be null.
	/// </summary>
	public partial class SPTreeNodeInformation
	{
		/// <summary>
		/// Gets or sets the job id.
		/// </summary>
		/// <value>The job id.</value>
		public int JobId
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the unique id.
		/// </summary>
		/// <value>The unique id.</value>
		public int UniqueId
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the family.
		/// </summary>
		/// <value>The family.</value>
		public SPVersionFamily Family
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets a value indicating whether this node is the primary source of backup selection.
		/// </summary>
		/// <value><c>true</c> if this instance is primary source node; otherwise, <c>false</c>.</value>
		public bool IsPrimary
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the scope.
		/// </summary>
		/// <value>The scope.</value>
		public int Scope
		{
			get;
			set;
		}
	}
}
