/*
 * Builds a control that hosts a Windows Forms tree grid and a details grid inside WPF panels, and
 * fills the details grid with transposed tables. In these tables each object property becomes a
 * row and each object becomes a column. BindData<T> passes a list through ConvertToDataTable and
 * then ConvertToTRDataTable before binding it. Clicking a tree row reads the ComparisonDetails
 * list stored in that row's Tag. For each item, CompareMethod colours the matching property rows
 * in that item's column. InitializeComponent has to run first, because every other method uses the
 * grids it creates.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Controls;
using System.Windows.Forms.Integration;
using System.Windows.Input;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;


namespace Pelvera.SPInsight.UserControls
{
	public partial class TreeListView : UserControl, IDisposable
    {
        public void Dispose() { }

        /// <summary>
        /// Builds the visual tree in code rather than XAML, nesting the panels from the inside out.
        /// Both grids are wrapped in WindowsFormsHost elements in a split container, and dockMain
        /// becomes the control's content.
        /// </summary>
        public void InitializeComponent()
        {
            dockMain = new DockPanel();
            grdInventoryStatus = new DockPanel();
            grdMain = new Grid();
            grdTree = new Grid();
            grdDetails = new Grid();
            dockContainer = new DockPanel();
            splitContainer = new SplitContainer();
            treeGridHost = new WindowsFormsHost();
            ContainerTreeGridView = new TreeGridView();
            detailsGridHost = new WindowsFormsHost();
            ContainerDetailsGridView = new System.Windows.Forms.DataGridView();
            grdLableDetails = new DockPanel();
            txtLableDetails = new TextBlock();

            treeGridHost.Child = ContainerTreeGridView;
            detailsGridHost.Child = ContainerDetailsGridView;
            splitContainer.Children.Add(treeGridHost);
            splitContainer.Children.Add(detailsGridHost);
            dockContainer.Children.Add(splitContainer);
            grdLableDetails.Children.Add(txtLableDetails);
            grdTree.Children.Add(grdLableDetails);
            grdDetails.Children.Add(dockContainer);
            grdMain.Children.Add(grdTree);
            grdMain.Children.Add(grdDetails);
            grdInventoryStatus.Children.Add(grdMain);
            dockMain.Children.Add(grdInventoryStatus);
            this.Content = dockMain;
        }

        /// <summary>
        /// Column 0 of the bound table holds the property names, so it is shaded grey to set it
        /// apart from the value columns. If the table has no columns, indexing Columns[0] throws,
        /// and the exception is caught and logged.
        /// </summary>
        private void BindData<T>(List<T> _data,string firstColumnHasPropertyName = null)
        {
            try
            {
                // Clearing the source first detaches the previous table before the new one is
                // bound.
                this.ContainerDetailsGridView.DataSource = null;
                this.ContainerDetailsGridView.DataSource = ConvertToTRDataTable<T>(_data, firstColumnHasPropertyName);
                ContainerDetailsGridView.Columns[0].DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(225, 225, 225);
                ContainerDetailsGridView.Columns[0].DefaultCellStyle.ForeColor = System.Drawing.Color.Black;
            }
            catch (Exception er)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TreeListView", "GenerateTransposedTable", er);
            }
        }

        /// <summary>
        /// Item k of the list (counting from zero) is matched against column k+1, because column 0
        /// holds the property names. For example, the third item's differences are marked in column
        /// 3. The grid is not rebound here; only existing rows are styled.
        /// </summary>
        private void BindData(List<ComparisonDetails> _data)
        {
            var count = 0;
            foreach (var details in _data)
            {
                CompareMethod(details.differences, count + 1);
                count++;
            }
        }


        /// <summary>
        /// A row matches when the text in its first cell equals one of the names in columnlist,
        /// ignoring case. Matching cells in columnIndex get a red foreground and _headerfont. When
        /// the "Show differences" filter is selected, each row is hidden first and shown again only
        /// if it matches.
        /// </summary>
        private void CompareMethod(List<string> columnlist, int columnIndex)
        {
            bool isrowED = false;
            if (columnlist != null)
            {
                if (_liveCompareForm != null && _liveCompareForm.viewResult != null && _liveCompareForm.viewResult.filterListBox.SelectedItem != null)
                {
                    var item = _liveCompareForm.viewResult.filterListBox.SelectedItem as Pages.FilterCondition;
                    if (item.Name == "Show differences")
                    { isrowED = true; }

                }
                foreach (System.Windows.Forms.DataGridViewRow droungItem in ContainerDetailsGridView.Rows)
                {
                    try
                    {
                        if (isrowED)
                        {
                            ContainerDetailsGridView.Rows[droungItem.Index].Visible = false;

                        }
                        foreach (var coliitem in columnlist)
                        {
                            try
                            {
                                // A null first cell is treated as an empty string, so ToLower
                                // never runs on null.
                                var METADETACELL = droungItem.Cells[0].Value == null ? "" : droungItem.Cells[0].Value.ToString();
                                if (METADETACELL.ToLower() == coliitem.ToLower())
                                {
                                    if (isrowED)
                                    {
                                        ContainerDetailsGridView.Rows[droungItem.Index].Visible = true;
                                    }

                                    // The DataGridView indexer takes the column first and the row
                                    // second.
                                    ContainerDetailsGridView[columnIndex, droungItem.Index].Style.ForeColor = Color.Red;
                                    ContainerDetailsGridView[columnIndex, droungItem.Index].Style.Font = _headerfont;

                                }
                            }
                            catch (Exception er)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryViewerForm", "ChangeCellForeColor", "cell check", er);
                            }
                        }
                    }
                    catch (Exception er)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("InventoryViewerForm", "ChangeCellForeColor", er);
                    }
                }
            }
        }

        /// <summary>
        /// Turns input columns into output rows. For example, input columns Name and Size with rows
        /// (A,1) and (B,2), and firstColumn "Name", give output columns Name, A(1) and B(2). The
        /// output rows are [Name, A, B] and [Size, 1, 2]. With a single input row, the column is
        /// just "A" with no counter. Without firstColumn, only Property and Value exist, which fits
        /// one input row. Any exception is swallowed, and the table is returned as far as it was
        /// built.
        /// </summary>
        public DataTable GenerateTransposedTable(DataTable input, string firstColumn = null)
        {
            DataTable inputTable = input;
            DataTable outputTable = new DataTable();
            try
            {
                string columnName = string.Empty;
                if (!string.IsNullOrEmpty(firstColumn))
                {
                    outputTable.Columns.Add(inputTable.Columns[firstColumn].ColumnName.ToString());
                    int count = 1;
                    foreach (DataRow input_Row in inputTable.Rows)
                    {
                        if (inputTable.Rows.Count > 1)
                        {
                            // The counter keeps column names distinct when several rows share the
                            // same key value.
                            columnName = string.Format("{0}({1})", input_Row[firstColumn].ToString(), count);
                            count++;
                        }
                        else
                        {
                            columnName = input_Row[firstColumn].ToString();
                        }
                        outputTable.Columns.Add(columnName);
                    }
                }
                else
                {
                    outputTable.Columns.Add("Property");
                    outputTable.Columns.Add("Value");
                }



                // Each input column becomes one output row: cell 0 is the column name, and cell
                // j+1 is the text of input row j.
                for (int i = 0; i <= inputTable.Columns.Count - 1; i++)
                {
                    DataRow r = outputTable.NewRow();
                    r[0] = inputTable.Columns[i].ColumnName.ToString();
                    for (int j = 0; j <= inputTable.Rows.Count - 1; j++)
                    {
                        string input_2DColumn = inputTable.Rows[j][i].ToString();
                        // A second input row with only the Property and Value columns would write
                        // past index 1 here and throw.
                        r[j + 1] = input_2DColumn;
                    }
                    outputTable.Rows.Add(r);
                }
            }
            catch (Exception)
            {

            }
            return outputTable;
        }

        /// <summary>
        /// Uses the same transposition as GenerateTransposedTable, but on a table built from a
        /// typed list. firstColumnHasPropertyName must match a property's DisplayName, because
        /// ConvertToDataTable names its columns that way. Exceptions are logged, and the partly
        /// built table is returned.
        /// </summary>
        private DataTable ConvertToTRDataTable<T>(List<T> _data, string firstColumnHasPropertyName = null)
        {
            DataTable inputTable = ConvertToDataTable<T>(_data);
            DataTable outputTable = new DataTable();
            try
            {
                string columnName = string.Empty;
                if (!string.IsNullOrEmpty(firstColumnHasPropertyName))
                {
                    outputTable.Columns.Add(inputTable.Columns[firstColumnHasPropertyName].ColumnName.ToString());
                    int count = 1;
                    foreach (DataRow input_Row in inputTable.Rows)
                    {
                        if (inputTable.Rows.Count > 1)
                        {
                            columnName = string.Format("{0}({1})", input_Row[firstColumnHasPropertyName].ToString(), count);
                            count++;
                        }
                        else
                        {
                            columnName = input_Row[firstColumnHasPropertyName].ToString();
                        }
                        outputTable.Columns.Add(columnName);
                    }
                }
                else
                {
                    outputTable.Columns.Add("Property");
                    outputTable.Columns.Add("Value");
                }
                for (int i = 0; i <= inputTable.Columns.Count - 1; i++)
                {
                    DataRow r = outputTable.NewRow();
                    r[0] = inputTable.Columns[i].ColumnName.ToString();
                    for (int j = 0; j <= inputTable.Rows.Count - 1; j++)
                    {
                        string input_2DColumn = inputTable.Rows[j][i].ToString();
                        r[j + 1] = input_2DColumn;
                    }
                    outputTable.Rows.Add(r);
                }
            }
            catch (Exception er)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeViewerForm", "GenerateTransposedTable", er);
            }
            return outputTable;
        }

        /// <summary>
        /// Makes one column per property reported by TypeDescriptor and one row per list item, in
        /// list order. An empty list gives the columns but no rows. A null list throws at the
        /// foreach, which is caught and logged, and the table is returned with its columns only.
        /// </summary>
        public DataTable ConvertToDataTable<T>(List<T> data)
        {
            DataTable dataTable = new DataTable();
            try
            {
                System.ComponentModel.PropertyDescriptorCollection properties =
                    System.ComponentModel.TypeDescriptor.GetProperties(typeof(T));
                for (int i = 0; i < properties.Count; i++)
                {
                    System.ComponentModel.PropertyDescriptor property = properties[i];
                    // DataColumn does not accept Nullable<T> types, so an int? property becomes an
                    // int column.
                    dataTable.Columns.Add(property.DisplayName, Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType);
                }
                // The same values array is filled again for each item before its row is added.
                object[] values = new object[properties.Count];
                foreach (T item in data)
                {
                    for (int i = 0; i < values.Length; i++)
                    {
                        values[i] = properties[i].GetValue(item);
                    }
                    dataTable.Rows.Add(values);
                }
            }
            catch (Exception er)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeViewerForm", "GenerateTransposedTable", er);
            }

            return dataTable;
        }

        private void uctreeGridView_SizeChanged(object sender, EventArgs e)
        {
            
        }

        /// <summary>
        /// Only the first selected tree row is used. Its Tag must be a
        /// List&lt;ComparisonDetails&gt;. Any other type makes the cast throw, and that is logged.
        /// A null or empty list hides the details grid.
        /// </summary>
        private void uctreeGridView_Click(object sender, EventArgs e)
        {
            try
            {
                if (ContainerTreeGridView.SelectedRows.Count > 0)
                {
                    // The details grid is shown before the Tag is checked, and hidden again below
                    // when there is nothing to compare.
                    ContainerDetailsGridView.Visible = true;
                    var _selectRow = ContainerTreeGridView.SelectedRows[0];
                    List<ComparisonDetails> _selectedObjDetails = (List<ComparisonDetails>)_selectRow.Tag;
                    if (_selectedObjDetails != null && _selectedObjDetails.Count > 0)
                    {
                        BindData(_selectedObjDetails);
                    }
                    else
                    {
                        ContainerDetailsGridView.Visible = false;
                    }
                }
            }
            catch (Exception er)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeViewerForm", "TreeGridView_Click", er);
            }
        }

        private void uctreeGridView_PreviewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            
        }
    }
}
