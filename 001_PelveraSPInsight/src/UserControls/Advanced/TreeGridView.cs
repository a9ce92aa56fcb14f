// The program's own WinForms tree grid: a DataGridView whose
// rows are the nodes of a tree. A node's children are rows shown under it while it is expanded;
// each cell indents its text by the node's level, the first column draws the expand glyph, and a
// cell shows its node's image where ImageVisible is set. The compare trackers and TreeListView
// use it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Pelvera.SPInsight.UserControls.Advanced
{
    public class TreeGridView : DataGridView
    {
        private readonly TreeGridNode _root;

        public TreeGridView()
        {
            AllowUserToAddRows = false;
            AllowUserToDeleteRows = false;
            RowHeadersVisible = false;
            SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            _root = new TreeGridNode(this, null);
        }

        public TreeGridNodeCollection Nodes
        {
            get { return _root.Nodes; }
        }

        public event EventHandler<ExpandingEventArgs> NodeExpanding;
        public event EventHandler<ExpandedEventArgs> NodeExpanded;
        public event EventHandler<CollapsingEventArgs> NodeCollapsing;
        public event EventHandler<CollapsedEventArgs> NodeCollapsed;

        internal bool RaiseExpanding(TreeGridNode node)
        {
            var e = new ExpandingEventArgs(node);
            NodeExpanding?.Invoke(this, e);
            return !e.Cancel;
        }

        internal void RaiseExpanded(TreeGridNode node) { NodeExpanded?.Invoke(this, new ExpandedEventArgs(node)); }

        internal bool RaiseCollapsing(TreeGridNode node)
        {
            var e = new CollapsingEventArgs(node);
            NodeCollapsing?.Invoke(this, e);
            return !e.Cancel;
        }

        internal void RaiseCollapsed(TreeGridNode node) { NodeCollapsed?.Invoke(this, new CollapsedEventArgs(node)); }

        /// <summary>Width of one level of indent and of the expand glyph's box.</summary>
        public int IndentWidth { get; set; } = 16;

        protected override void OnCellMouseDown(DataGridViewCellMouseEventArgs e)
        {
            base.OnCellMouseDown(e);
            if (e.RowIndex < 0 || e.ColumnIndex != 0) return;
            var node = Rows[e.RowIndex] as TreeGridNode;
            if (node == null || node.Nodes.Count == 0) return;
            int glyphLeft = node.Level * IndentWidth;
            if (e.X >= glyphLeft && e.X < glyphLeft + IndentWidth)
            {
                if (node.IsExpanded) node.Collapse(); else node.Expand();
            }
        }

        protected override void OnCellDoubleClick(DataGridViewCellEventArgs e)
        {
            base.OnCellDoubleClick(e);
            if (e.RowIndex < 0) return;
            var node = Rows[e.RowIndex] as TreeGridNode;
            if (node == null || node.Nodes.Count == 0) return;
            if (node.IsExpanded) node.Collapse(); else node.Expand();
        }

        internal void Show(TreeGridNode node)
        {
            TreeGridNode parent = node.Parent;
            int index;
            if (parent == null)
                index = Rows.Count;
            else
            {
                TreeGridNode last = parent;
                foreach (TreeGridNode sibling in parent.Nodes)
                {
                    if (sibling == node) break;
                    if (sibling.IsShown) last = sibling.LastShown();
                }
                index = last.Index + 1;
            }
            if (node.Cells.Count == 0) node.CreateCells(this);
            Rows.Insert(index, node);
            node.IsShown = true;
            if (node.IsExpanded)
                foreach (TreeGridNode child in node.Nodes) Show(child);
        }

        internal void Hide(TreeGridNode node)
        {
            foreach (TreeGridNode child in node.Nodes)
                if (child.IsShown) Hide(child);
            if (node.IsShown && node.Index >= 0) Rows.Remove(node);
            node.IsShown = false;
        }

        internal void Reset()
        {
            Rows.Clear();
        }
    }

    public partial class TreeGridNode : DataGridViewRow
    {
        private readonly TreeGridView _grid;
        private readonly TreeGridNode _parent;
        private readonly TreeGridNodeCollection _nodes;
        private bool _expanded;

        internal TreeGridNode(TreeGridView grid, TreeGridNode parent)
        {
            _grid = grid;
            _parent = parent;
            _nodes = new TreeGridNodeCollection(this);
            if (grid != null && grid.Columns.Count > 0) CreateCells(grid);
        }

        public TreeGridNode() : this(null, null) { }

        internal TreeGridView Grid { get { return _grid; } }

        internal bool IsShown { get; set; }

        internal bool IsRoot { get { return _grid != null && _parent == null; } }

        public TreeGridNodeCollection Nodes { get { return _nodes; } }

        /// <summary>The node above this one; null for a top node.</summary>
        public TreeGridNode Parent { get { return _parent == null || _parent.IsRoot ? null : _parent; } }

        public int Level { get { return Parent == null ? 0 : Parent.Level + 1; } }

        public bool IsExpanded { get { return _expanded; } }

        public Image Image { get; set; }

        public bool Expand()
        {
            if (_expanded) return true;
            if (_grid != null && !_grid.RaiseExpanding(this)) return false;
            _expanded = true;
            if (IsShown && _grid != null)
                foreach (TreeGridNode child in _nodes) _grid.Show(child);
            if (_grid != null) _grid.RaiseExpanded(this);
            return true;
        }

        public bool Collapse()
        {
            if (!_expanded) return true;
            if (_grid != null && !_grid.RaiseCollapsing(this)) return false;
            if (IsShown && _grid != null)
                foreach (TreeGridNode child in _nodes) _grid.Hide(child);
            _expanded = false;
            if (_grid != null) _grid.RaiseCollapsed(this);
            return true;
        }

        internal TreeGridNode LastShown()
        {
            TreeGridNode last = this;
            if (_expanded)
                foreach (TreeGridNode child in _nodes)
                    if (child.IsShown) last = child.LastShown();
            return last;
        }

        internal void OnChildAdded(TreeGridNode child)
        {
            if (_grid == null) return;
            if (IsRoot || (IsShown && _expanded)) _grid.Show(child);
        }
    }

    public class TreeGridNodeCollection : IEnumerable<TreeGridNode>
    {
        private readonly TreeGridNode _owner;
        private readonly List<TreeGridNode> _list = new List<TreeGridNode>();

        internal TreeGridNodeCollection(TreeGridNode owner)
        {
            _owner = owner;
        }

        public int Count { get { return _list.Count; } }

        public TreeGridNode this[int index] { get { return _list[index]; } }

        /// <summary>Adds a node whose cells take the given values, in column order.</summary>
        public TreeGridNode Add(params object[] values)
        {
            var node = new TreeGridNode(_owner.Grid, _owner);
            for (int i = 0; values != null && i < values.Length && i < node.Cells.Count; i++)
                node.Cells[i].Value = values[i];
            _list.Add(node);
            _owner.OnChildAdded(node);
            return node;
        }

        public void Clear()
        {
            if (_owner.Grid != null)
            {
                if (_owner.IsRoot) _owner.Grid.Reset();
                else foreach (TreeGridNode node in _list) _owner.Grid.Hide(node);
            }
            _list.Clear();
        }

        public IEnumerator<TreeGridNode> GetEnumerator() { return _list.GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return _list.GetEnumerator(); }
    }

    public class TreeGridCell : DataGridViewTextBoxCell
    {
        /// <summary>Whether the cell shows its node's image before the text.</summary>
        public bool ImageVisible { get; set; }

        public override object Clone()
        {
            var cell = (TreeGridCell)base.Clone();
            cell.ImageVisible = ImageVisible;
            return cell;
        }

        protected override void Paint(Graphics graphics, Rectangle clipBounds, Rectangle cellBounds, int rowIndex,
            DataGridViewElementStates cellState, object value, object formattedValue, string errorText,
            DataGridViewCellStyle cellStyle, DataGridViewAdvancedBorderStyle advancedBorderStyle, DataGridViewPaintParts paintParts)
        {
            var node = OwningRow as TreeGridNode;
            var grid = DataGridView as TreeGridView;
            if (node == null || grid == null)
            {
                base.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts);
                return;
            }
            int indent = ColumnIndex == 0 ? (node.Level + 1) * grid.IndentWidth : 0;
            Image image = ImageVisible ? node.Image : null;
            int imageWidth = image != null ? cellBounds.Height : 0;
            Padding padding = cellStyle.Padding;
            cellStyle.Padding = new Padding(padding.Left + indent + imageWidth, padding.Top, padding.Right, padding.Bottom);
            base.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts);
            cellStyle.Padding = padding;

            int left = cellBounds.Left + padding.Left;
            if (ColumnIndex == 0 && node.Nodes.Count > 0)
            {
                int size = 8;
                var box = new Rectangle(left + node.Level * grid.IndentWidth + (grid.IndentWidth - size) / 2,
                    cellBounds.Top + (cellBounds.Height - size) / 2, size, size);
                graphics.DrawRectangle(Pens.Gray, box);
                graphics.DrawLine(Pens.Black, box.Left + 2, box.Top + size / 2, box.Right - 2, box.Top + size / 2);
                if (!node.IsExpanded)
                    graphics.DrawLine(Pens.Black, box.Left + size / 2, box.Top + 2, box.Left + size / 2, box.Bottom - 2);
            }
            if (image != null)
                graphics.DrawImage(image, new Rectangle(left + indent, cellBounds.Top + 1, imageWidth - 2, cellBounds.Height - 2));
        }
    }

    public class TreeGridColumn : DataGridViewTextBoxColumn
    {
        public TreeGridColumn()
        {
            CellTemplate = new TreeGridCell();
        }
    }

    public class ExpandingEventArgs : System.ComponentModel.CancelEventArgs
    {
        public ExpandingEventArgs(TreeGridNode node) { Node = node; }
        public TreeGridNode Node { get; private set; }
    }

    public class ExpandedEventArgs : EventArgs
    {
        public ExpandedEventArgs(TreeGridNode node) { Node = node; }
        public TreeGridNode Node { get; private set; }
    }

    public class CollapsingEventArgs : System.ComponentModel.CancelEventArgs
    {
        public CollapsingEventArgs(TreeGridNode node) { Node = node; }
        public TreeGridNode Node { get; private set; }
    }

    public class CollapsedEventArgs : EventArgs
    {
        public CollapsedEventArgs(TreeGridNode node) { Node = node; }
        public TreeGridNode Node { get; private set; }
    }
}
