using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;

namespace Pelvera.SPInsight.Core
{
   /// <summary>
   /// As a DependencyObject, each instance belongs to the thread that created it. Reading or
   /// writing its dependency properties from another thread throws.
   /// </summary>
   public class TreeViewItemData:DependencyObject
    {
        public string Image { get; set; }
        public bool IsRoot { get; set; }

        public bool IsListAndLib { get; set; }

        /// <summary>
        /// Only Children, Title, Expand, Selected and BG are dependency properties that notify
        /// bindings. The rest are plain auto-properties.
        /// </summary>
        public ObservableCollection<TreeViewItemData> Children
        {
            // No default is registered, so Children is null until it is assigned. Callers must set
            // it before adding child nodes.
            get { return (ObservableCollection<TreeViewItemData>)GetValue(_childrenProperty); }
            set { SetValue(_childrenProperty, value); }
        }

        public string Title
        {
            get { return (string)GetValue(_titleProperty); }
            set { SetValue(_titleProperty,value); }
        }

        /// <summary>
        /// Registered without metadata, so Expand and Selected start as false.
        /// </summary>
        public bool Expand
        {
            get { return (bool)GetValue(_expandProperty); }
            set { SetValue(_expandProperty, value); }
        }

        public bool Selected
        {
            get { return (bool)GetValue(_selectedProperty); }
            set { SetValue(_selectedProperty, value); }
        }

        public string BG
        {
            get { return (string)GetValue(_bGProperty); }
            set { SetValue(_bGProperty, value); }
        }

        public Guid Id { get; set; }

        public int ListItemId { get; set; }

        /// <summary>
        /// The names passed to Register must match the property names, or bindings by name will not
        /// reach these values.
        /// </summary>
        public static readonly DependencyProperty _childrenProperty =
            DependencyProperty.Register("Children", typeof(ObservableCollection<TreeViewItemData>), typeof(TreeViewItemData));

        public static readonly DependencyProperty _titleProperty =
            DependencyProperty.Register("Title", typeof(string), typeof(TreeViewItemData));

        public static readonly DependencyProperty _expandProperty =
            DependencyProperty.Register("Expand", typeof(bool), typeof(TreeViewItemData));
        
        public static readonly DependencyProperty _selectedProperty =
            DependencyProperty.Register("Selected", typeof(bool), typeof(TreeViewItemData));

        public static readonly DependencyProperty _bGProperty =
            DependencyProperty.Register("BG", typeof(string), typeof(TreeViewItemData));

        public string Description { get; set; }

        public string ModifiedDate { get; set; }

        public int ItemsCount { get; set; }

        public string Type { get; set; }

        public string ObjectType { get; set; }

        public string Parent { get; set; }

        public Guid WebId { get; set; }

        public string Url { get; set; }

        public string ListUrl { get; set; }

        public TreeViewItemData CurrentParent { get; set; }

        public SPTreeNodeType TreeViewItemType { get; set; }

        public List<SPTreeNodeInformation> TreeNodeInformationList { get; set; }

        public string SelectedImage { get; set; }

        public int JobId { get; set; }

        public string Text { get; set; }

        public string Name { get; set; }

        public int? UniqueId { get; set; }

        public object Tag { get; set; }

        public SPTreeNodeType NodeType { get; set; }

        public SPVersionFamily Family { get; set; }

        public bool IsContainer { get; set; }
    }
}
