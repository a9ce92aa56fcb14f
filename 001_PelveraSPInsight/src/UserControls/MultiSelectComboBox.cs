using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Drop-down list of check boxes (the months of a monthly schedule). ItemsSource maps each
    /// caption to its value; an entry "Select All" checks or clears every other entry. Text is the
    /// checked captions joined by commas, and setting it checks the captions it names, whatever
    /// their case.
    /// </summary>
    public partial class MultiSelectComboBox : UserControl
    {
        private const string SelectAll = "Select All";
        private readonly ComboBox comboBox = new ComboBox() { IsEditable = true, IsReadOnly = true, StaysOpenOnEdit = true };
        private readonly List<CheckBox> checkBoxes = new List<CheckBox>();
        private Dictionary<string, object> itemsSource = new Dictionary<string, object>();
        private bool updating;

        public MultiSelectComboBox()
        {
            Content = comboBox;
        }

        public Dictionary<string, object> ItemsSource
        {
            get { return itemsSource; }
            set
            {
                itemsSource = value ?? new Dictionary<string, object>();
                checkBoxes.Clear();
                comboBox.Items.Clear();
                foreach (string caption in itemsSource.Keys)
                {
                    CheckBox checkBox = new CheckBox() { Content = caption };
                    checkBox.Checked += CheckBox_Changed;
                    checkBox.Unchecked += CheckBox_Changed;
                    checkBoxes.Add(checkBox);
                    comboBox.Items.Add(checkBox);
                }
                UpdateText();
            }
        }

        /// <summary>
        /// The checked entries, "Select All" left out, in the order of ItemsSource.
        /// </summary>
        public Dictionary<string, object> SelectedItems
        {
            get
            {
                return checkBoxes.Where(m => m.IsChecked == true && (string)m.Content != SelectAll)
                                 .ToDictionary(m => (string)m.Content, m => itemsSource[(string)m.Content]);
            }
        }

        public string Text
        {
            get { return comboBox.Text; }
            set
            {
                HashSet<string> names = new HashSet<string>((value ?? "").Split(',').Select(m => m.Trim()), StringComparer.OrdinalIgnoreCase);
                updating = true;
                foreach (CheckBox checkBox in checkBoxes)
                    checkBox.IsChecked = names.Contains((string)checkBox.Content);
                updating = false;
                UpdateText();
            }
        }

        private void CheckBox_Changed(object sender, RoutedEventArgs e)
        {
            if (updating)
                return;
            CheckBox changed = (CheckBox)sender;
            updating = true;
            if ((string)changed.Content == SelectAll)
            {
                foreach (CheckBox checkBox in checkBoxes)
                    checkBox.IsChecked = changed.IsChecked;
            }
            else
            {
                CheckBox selectAll = checkBoxes.FirstOrDefault(m => (string)m.Content == SelectAll);
                if (selectAll != null)
                    selectAll.IsChecked = checkBoxes.Where(m => m != selectAll).All(m => m.IsChecked == true);
            }
            updating = false;
            UpdateText();
        }

        private void UpdateText()
        {
            comboBox.Text = string.Join(",", SelectedItems.Keys);
        }
    }
}
