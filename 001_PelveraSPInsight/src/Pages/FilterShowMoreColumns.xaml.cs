/*
 * A WPF user control for one extra filter row. It fills an operator combo box and a column combo
 * box from lists supplied by the caller and preselects the first entry of each. Clicking a border
 * inside a combo box template opens or closes that combo box's drop-down, and any error is written
 * to the shared error log.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Pages
{
    public class ComboboxModel
    {
        public string Name
        {
            get;
            set;
        }
        public string DisplayName
        {
            get;
            set;
        }
        public string Type
        {
            get;
            set;
        }
    }
    /// <summary>
    /// Interaction logic for FilterShowMoreColumns.xaml
    /// </summary>
    public partial class FilterShowMoreColumns : UserControl
    {
        public FilterShowMoreColumns(List<string> operatorList, List<ComboboxModel> comboModel)
        {
            InitializeComponent();
            // Operators are plain strings, while the column list uses ComboboxModel items.
            MoreColCombo.ItemsSource = operatorList;
            MoreColCombo.SelectedIndex = 0;
            columnName.ItemsSource = comboModel;
            columnName.SelectedIndex = 0;
        }

        /// <summary>
        /// The toggle is queued on the dispatcher and awaited, so it runs after the current mouse
        /// event has been handled.
        /// </summary>
        private async void ContentPresentor_MouseLeftButtonDown(object sender,
        MouseButtonEventArgs e)
        {
            await Dispatcher.BeginInvoke((Action)(() =>
            {
            try
            {
                // Only a Border whose templated parent is a ComboBox reacts; clicks from any other
                // sender are ignored.
                if (sender is Border && ((Border)sender).TemplatedParent is ComboBox)
                {
                    ComboBox cmbCompro = (ComboBox)((Border)sender).TemplatedParent;
                    if (cmbCompro.IsDropDownOpen == true)
                    {
                        cmbCompro.IsDropDownOpen = false;
                    }
                    else
                    {
                        cmbCompro.IsDropDownOpen = true;
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, and the error is not rethrown to the
                // caller.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterShowMoreColumns", "contentPresentor_MouseLeftButtonDown", ex.Message);
            }
            }));
        }



    }
}
