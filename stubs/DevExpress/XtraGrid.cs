// Stand-in for DevExpress.XtraGrid (DevExpress WinForms, not served by NuGet): GridControl,
// GridView, GridColumn and GridHitInfo as used by Saldenabgleich, as a thin layer over a Windows
// Forms DataGridView. Only the members that Saldenabgleich calls. The view makes one column per
// public property of the bound list's item type; the auto filter row is a strip of text boxes above
// the grid (one per visible column, "contains" on the display text); ExportToXlsx writes the
// visible columns and the shown rows with ClosedXML.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using ClosedXML.Excel;
using DevExpress.Utils;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;

namespace DevExpress.XtraGrid
{
    public enum ColumnFilterMode { Value, DisplayText }

    public class ViewCollection : List<BaseView>
    {
    }

    public class GridControl : UserControl, ISupportInitialize
    {
        private object _dataSource;

        public GridControl()
        {
            Grid = new DataGridView
            {
                Dock = DockStyle.Fill,
                AutoGenerateColumns = false,
                AllowUserToAddRows = false,
                AllowUserToDeleteRows = false,
                SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                MultiSelect = false,
                RowHeadersVisible = false,
            };
            FilterRow = new FlowLayoutPanel { Dock = DockStyle.Top, Height = 24, WrapContents = false, Visible = false };
            Controls.Add(Grid);
            Controls.Add(FilterRow);
        }

        internal DataGridView Grid { get; }
        internal FlowLayoutPanel FilterRow { get; }

        public object DataSource
        {
            get => _dataSource;
            set
            {
                _dataSource = value;
                (MainView as GridView)?.OnDataSourceChanged();
            }
        }

        public BaseView MainView { get; set; }
        /// <summary>
        /// The menu manager is stored and never used in this stub; in DevExpress it sets the look
        /// of the grid's popup menus.
        /// </summary>
        public object MenuManager { get; set; }
        public ViewCollection ViewCollection { get; } = new ViewCollection();

        public void BeginInit() { }
        public void EndInit() { }

        public void ExportToXlsx(string filePath)
        {
            (MainView as GridView)?.ExportToXlsx(filePath);
        }
    }
}

namespace DevExpress.XtraGrid.Views.Base
{
    public class BaseView : Component, ISupportInitialize
    {
        private GridControl _gridControl;

        public string Name { get; set; }

        public GridControl GridControl
        {
            get => _gridControl;
            set
            {
                _gridControl = value;
                if (value != null)
                    OnAttach(value);
            }
        }

        protected virtual void OnAttach(GridControl gridControl) { }

        public void BeginInit() { }
        public void EndInit() { }
    }
}

namespace DevExpress.XtraGrid.Views.Grid.ViewInfo
{
    public class GridHitInfo
    {
        public bool InRow { get; internal set; }
        public bool InRowCell { get; internal set; }
        public GridColumn Column { get; internal set; }
    }
}

namespace DevExpress.XtraGrid.Views.Grid
{
    using DevExpress.XtraGrid.Views.Grid.ViewInfo;

    public class GridViewAppearances
    {
        public AppearanceObject HeaderPanel { get; } = new AppearanceObject();
    }

    public class GridOptionsView
    {
        private bool _showAutoFilterRow;
        internal event Action Changed;

        public bool ShowAutoFilterRow { get => _showAutoFilterRow; set { _showAutoFilterRow = value; Changed?.Invoke(); } }
        /// <summary>
        /// The flag is kept, but this stub never shows a group panel, unlike DevExpress, which
        /// shows a panel above the column headers for grouping by dragged headers.
        /// </summary>
        public bool ShowGroupPanel { get; set; } = true;
    }

    public class GridColumnCollection : List<GridColumn>
    {
        public GridColumn this[string fieldName] => this.FirstOrDefault(c => c.FieldName == fieldName);
    }

    public class GridView : BaseView
    {
        private Type _itemType;

        public GridView()
        {
            Appearance.HeaderPanel.Changed += ApplyHeaderPanel;
            OptionsView.Changed += BuildFilterRow;
        }

        public GridColumnCollection Columns { get; } = new GridColumnCollection();
        public GridViewAppearances Appearance { get; } = new GridViewAppearances();
        public GridOptionsView OptionsView { get; } = new GridOptionsView();
        public event EventHandler DoubleClick;

        private DataGridView Grid => GridControl?.Grid;

        protected override void OnAttach(GridControl gridControl)
        {
            gridControl.Grid.MouseDoubleClick += (s, e) =>
                DoubleClick?.Invoke(this, new DXMouseEventArgs(e.Button, e.Clicks, e.X, e.Y, e.Delta));
        }

        public GridHitInfo CalcHitInfo(Point pt)
        {
            var hit = Grid.HitTest(pt.X, pt.Y);
            return new GridHitInfo
            {
                InRow = hit.RowIndex >= 0,
                InRowCell = hit.Type == DataGridViewHitTestType.Cell,
                Column = hit.ColumnIndex >= 0 ? Columns.FirstOrDefault(c => c.DgvColumn == Grid.Columns[hit.ColumnIndex]) : null,
            };
        }

        public object GetFocusedRowCellValue(string fieldName)
        {
            if (Grid?.DataSource == null || Grid.BindingContext == null)
                return null;
            var cm = Grid.BindingContext[Grid.DataSource] as CurrencyManager;
            if (cm == null || cm.Position < 0 || cm.Position >= cm.Count)
                return null;
            return Columns[fieldName]?.GetValue(cm.Current);
        }

        internal void OnDataSourceChanged()
        {
            var source = GridControl.DataSource;
            if (source != null)
            {
                _itemType = ListBindingHelper.GetListItemType(source);
                // Columns the caller already put in Columns get no DataGridView column, so none of
                // them appear, unlike DevExpress, which shows a view's visible columns; only
                // columns made here from the item type's browsable properties are displayed.
                if (Columns.Count == 0)
                    PopulateColumns();
            }
            ShowRows();
        }

        private void PopulateColumns()
        {
            foreach (PropertyDescriptor prop in TypeDescriptor.GetProperties(_itemType))
            {
                if (!prop.IsBrowsable)
                    continue;
                var col = new GridColumn { FieldName = prop.Name };
                col.Attach(this, new DataGridViewTextBoxColumn { Name = prop.Name, DataPropertyName = prop.Name, HeaderText = prop.Name });
                Grid.Columns.Add(col.DgvColumn);
                Columns.Add(col);
            }
            BuildFilterRow();
        }

        /// <summary>The rows of the data source that pass the auto filter row.</summary>
        private List<object> ShownItems()
        {
            var items = new List<object>();
            if (GridControl.DataSource is IEnumerable list)
                foreach (var item in list)
                    if (PassesFilter(item))
                        items.Add(item);
            return items;
        }

        private bool PassesFilter(object item)
        {
            if (!OptionsView.ShowAutoFilterRow)
                return true;
            foreach (TextBox box in GridControl.FilterRow.Controls)
            {
                var col = (GridColumn)box.Tag;
                if (box.Text.Length > 0 && col.GetDisplayText(item).IndexOf(box.Text, StringComparison.CurrentCultureIgnoreCase) < 0)
                    return false;
            }
            return true;
        }

        private void ShowRows()
        {
            if (GridControl.DataSource == null || _itemType == null)
            {
                Grid.DataSource = null;
                return;
            }
            var items = ShownItems();
            var array = Array.CreateInstance(_itemType, items.Count);
            for (int i = 0; i < items.Count; i++)
                array.SetValue(items[i], i);
            Grid.DataSource = array;
        }

        private void BuildFilterRow()
        {
            if (GridControl == null)
                return;
            var row = GridControl.FilterRow;
            row.Controls.Clear();
            row.Visible = OptionsView.ShowAutoFilterRow;
            if (!OptionsView.ShowAutoFilterRow)
                return;
            foreach (var col in Columns.Where(c => c.Visible))
            {
                var box = new TextBox { Name = "filter_" + col.FieldName, Tag = col, Width = Math.Max(col.MinWidth, col.DgvColumn.Width), Margin = Padding.Empty };
                box.TextChanged += (s, e) => ShowRows();
                row.Controls.Add(box);
            }
        }

        private void ApplyHeaderPanel()
        {
            if (Grid != null)
                Grid.ColumnHeadersDefaultCellStyle.Alignment = Appearance.HeaderPanel.TextOptions.ToContentAlignment(DataGridViewContentAlignment.MiddleLeft);
        }

        internal void ExportToXlsx(string filePath)
        {
            var cols = Columns.Where(c => c.Visible).OrderBy(c => c.DgvColumn.DisplayIndex).ToList();
            using (var workbook = new XLWorkbook())
            {
                var sheet = workbook.Worksheets.Add("Sheet");
                for (int c = 0; c < cols.Count; c++)
                {
                    sheet.Cell(1, c + 1).Value = cols[c].GetCaption();
                    sheet.Cell(1, c + 1).Style.Font.Bold = true;
                }
                int r = 2;
                foreach (var item in ShownItems())
                {
                    for (int c = 0; c < cols.Count; c++)
                    {
                        var cell = sheet.Cell(r, c + 1);
                        var value = cols[c].GetValue(item);
                        if (value is double || value is decimal || value is int || value is long)
                        {
                            cell.Value = value;
                            if (cols[c].DisplayFormat.FormatString.Length > 0)
                                cell.Style.NumberFormat.Format = cols[c].DisplayFormat.FormatString;
                        }
                        else
                        {
                            cell.SetValue(Convert.ToString(value, CultureInfo.CurrentCulture));
                        }
                    }
                    r++;
                }
                workbook.SaveAs(filePath);
            }
        }
    }
}

namespace DevExpress.XtraGrid.Columns
{
    using DevExpress.XtraGrid.Views.Grid;

    public class OptionsColumn
    {
        private bool _allowEdit = true;
        internal event Action Changed;

        public bool AllowEdit { get => _allowEdit; set { _allowEdit = value; Changed?.Invoke(); } }
    }

    public class GridColumn
    {
        private string _caption;
        /// <summary>
        /// A new column starts visible in this stub; in DevExpress a column created in code stays
        /// hidden until Visible or VisibleIndex is set.
        /// </summary>
        private bool _visible = true;
        private int _minWidth = 20;

        public GridColumn()
        {
            OptionsColumn.Changed += Apply;
            DisplayFormat.Changed += Apply;
            AppearanceHeader.Changed += Apply;
            AppearanceCell.Changed += Apply;
        }

        internal DataGridViewColumn DgvColumn { get; private set; }
        internal GridView View { get; private set; }

        public string FieldName { get; set; }
        public string Caption { get => _caption; set { _caption = value; Apply(); } }
        public bool Visible { get => _visible; set { _visible = value; Apply(); } }
        public int MinWidth { get => _minWidth; set { _minWidth = value; Apply(); } }
        /// <summary>
        /// FilterMode is stored but ignored: the auto filter row always matches on display text,
        /// even for columns set to Value, which DevExpress filters by cell values.
        /// </summary>
        public ColumnFilterMode FilterMode { get; set; }
        public OptionsColumn OptionsColumn { get; } = new OptionsColumn();
        public FormatInfo DisplayFormat { get; } = new FormatInfo();
        public AppearanceObject AppearanceHeader { get; } = new AppearanceObject();
        public AppearanceObject AppearanceCell { get; } = new AppearanceObject();

        public string GetCaption()
        {
            return string.IsNullOrEmpty(Caption) ? FieldName : Caption;
        }

        internal void Attach(GridView view, DataGridViewColumn column)
        {
            View = view;
            DgvColumn = column;
            Apply();
        }

        internal object GetValue(object item)
        {
            return DevExpress.Data.Access.RowFieldReader.GetValue(item, FieldName);
        }

        internal string GetDisplayText(object item)
        {
            var value = GetValue(item);
            if (value is IFormattable f && DisplayFormat.FormatString.Length > 0)
                return f.ToString(DisplayFormat.FormatString, CultureInfo.CurrentCulture);
            return Convert.ToString(value, CultureInfo.CurrentCulture) ?? "";
        }

        private void Apply()
        {
            if (DgvColumn == null)
                return;
            DgvColumn.HeaderText = GetCaption();
            DgvColumn.Visible = _visible;
            DgvColumn.MinimumWidth = Math.Max(2, _minWidth);
            DgvColumn.ReadOnly = !OptionsColumn.AllowEdit;
            DgvColumn.DefaultCellStyle.Format = DisplayFormat.FormatString;
            DgvColumn.DefaultCellStyle.BackColor = AppearanceCell.BackColor;
            DgvColumn.DefaultCellStyle.Alignment = AppearanceCell.TextOptions.ToContentAlignment(
                DisplayFormat.FormatType == FormatType.Numeric ? DataGridViewContentAlignment.MiddleRight : DataGridViewContentAlignment.MiddleLeft);
            DgvColumn.HeaderCell.Style.BackColor = AppearanceHeader.BackColor;
        }
    }
}
