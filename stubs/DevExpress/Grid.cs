// Stand-in for DevExpress's grid, which is not served: GridControl is a DataGridView that shows the
// rows of its view's data source, the view's bound and unbound columns, the check marks of a
// GridCheckMarksSelection, the preview line of each row, and each column's sum under its caption.
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;
using LORVAVEX.MINETRA.WinForms;

namespace DevExpress.Data
{
    public enum UnboundColumnType { Bound, Decimal }

    public enum SummaryItemType { None, Sum }
}

namespace DevExpress.Utils
{
    public enum FormatType { None, Numeric }

    public class FormatInfo
    {
        public FormatType FormatType { get; set; }
        public string FormatString { get; set; }
    }
}

namespace DevExpress.XtraGrid.Columns
{
    public class GridColumnSummaryItem
    {
        public string FieldName { get; set; }
        public string DisplayFormat { get; set; }
        public SummaryItemType SummaryType { get; set; }
        public decimal SummaryValue { get; internal set; }
    }

    public class GridColumn
    {
        internal GridColumnCollection Collection;

        public GridColumn()
        {
            DisplayFormat = new FormatInfo();
            SummaryItem = new GridColumnSummaryItem();
        }

        public string Name { get; set; }
        public string Caption { get; set; }
        public string FieldName { get; set; }
        public bool Visible { get; set; }
        public UnboundColumnType UnboundType { get; set; }
        public FormatInfo DisplayFormat { get; private set; }
        public GridColumnSummaryItem SummaryItem { get; private set; }

        public int AbsoluteIndex
        {
            get { return Collection == null ? -1 : Collection.IndexOf(this); }
        }
    }

    public class GridColumnCollection : Collection<GridColumn>
    {
        public GridColumn AddField(string fieldName)
        {
            GridColumn column = new GridColumn { FieldName = fieldName, Caption = fieldName };
            Add(column);
            return column;
        }

        protected override void InsertItem(int index, GridColumn item)
        {
            item.Collection = this;
            base.InsertItem(index, item);
        }
    }
}

namespace DevExpress.XtraGrid.Views.Base
{
    public delegate void CustomColumnDataEventHandler(object sender, CustomColumnDataEventArgs e);

    public class CustomColumnDataEventArgs : EventArgs
    {
        public GridColumn Column { get; internal set; }
        public int ListSourceRowIndex { get; internal set; }
        public object Row { get; internal set; }
        public bool IsGetData { get; internal set; }
        public object Value { get; set; }
    }
}

namespace DevExpress.XtraGrid.Views.Grid
{
    public class GridOptionsView
    {
        internal GridView View;
        bool showPreview;

        public bool ShowPreview
        {
            get { return showPreview; }
            // In this stub the preview is a separate column, rebuilt by reassigning the data
            // source. DevExpress draws the preview as an extra line beneath each row.
            set { showPreview = value; View.RefreshData(); }
        }
    }

    public class GridView : Component
    {
        public GridView()
        {
            Columns = new GridColumnCollection();
            OptionsView = new GridOptionsView { View = this };
        }

        public event CustomColumnDataEventHandler CustomUnboundColumnData;

        public GridColumnCollection Columns { get; private set; }
        public GridOptionsView OptionsView { get; private set; }
        public string PreviewFieldName { get; set; }
        public GridControl GridControl { get; internal set; }
        internal GridCheckMarksSelection CheckMarks;

        /// <summary>Rows are not grouped here, so every row is already shown.</summary>
        public void ExpandAllGroups()
        {
        }

        internal void RefreshData()
        {
            if (GridControl != null) GridControl.DataSource = GridControl.DataSource;
        }

        internal object GetValue(GridColumn column, object row, int index)
        {
            if (column.UnboundType == UnboundColumnType.Bound)
                return TypeDescriptor.GetProperties(row)[column.FieldName].GetValue(row);
            CustomColumnDataEventArgs e = new CustomColumnDataEventArgs { Column = column, Row = row, ListSourceRowIndex = index, IsGetData = true };
            if (CustomUnboundColumnData != null) CustomUnboundColumnData(this, e);
            return e.Value;
        }
    }
}

namespace DevExpress.XtraGrid
{
    public class GridControl : DataGridView
    {
        const string CheckColumn = "CheckMarkSelection", PreviewColumn = "Preview";
        GridView mainView;

        public GridControl()
        {
            AutoGenerateColumns = false;
            AllowUserToAddRows = false;
            AllowUserToDeleteRows = false;
            RowHeadersVisible = false;
            ColumnHeadersHeight = 2 * ColumnHeadersHeight;
            ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True;
            AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells;
        }

        public GridView MainView
        {
            get { return mainView; }
            set { mainView = value; value.GridControl = this; }
        }

        public new object DataSource
        {
            get { return base.DataSource; }
            set
            {
                base.DataSource = null;
                Columns.Clear();
                // A source that isn't an IList, such as a DataTable, counts as having no rows for
                // the sums here, whereas DevExpress sums DataTable sources too.
                IList rows = value as IList ?? new object[0];
                if (mainView.CheckMarks != null)
                    Columns.Add(new DataGridViewCheckBoxColumn { CellTemplate = new CheckMarkCell(), Name = CheckColumn, HeaderText = "", ReadOnly = true, Width = 30, AutoSizeMode = DataGridViewAutoSizeColumnMode.None });
                if (mainView.OptionsView.ShowPreview && mainView.PreviewFieldName != null)
                    Columns.Add(new DataGridViewTextBoxColumn { Name = PreviewColumn, HeaderText = "", DataPropertyName = mainView.PreviewFieldName, ReadOnly = true, AutoSizeMode = DataGridViewAutoSizeColumnMode.None, Width = 160, DefaultCellStyle = { ForeColor = System.Drawing.Color.Blue } });
                foreach (GridColumn column in mainView.Columns.Where(c => c.Visible))
                {
                    string header = column.Caption;
                    if (column.SummaryItem.SummaryType == SummaryItemType.Sum)
                    {
                        column.SummaryItem.SummaryValue = Enumerable.Range(0, rows.Count).Sum(i => Convert.ToDecimal(mainView.GetValue(column, rows[i], i) ?? 0m));
                        // Sums are taken once, when DataSource is set, and shown as a second
                        // header line. DevExpress shows a column's total summary in the view
                        // footer instead.
                        header += Environment.NewLine + string.Format(column.SummaryItem.DisplayFormat ?? "{0}", column.SummaryItem.SummaryValue);
                    }
                    Columns.Add(new DataGridViewTextBoxColumn { Name = column.FieldName, HeaderText = header, Tag = column, ReadOnly = true, DataPropertyName = column.UnboundType == UnboundColumnType.Bound ? column.FieldName : null, DefaultCellStyle = { Format = column.DisplayFormat.FormatString } });
                }
                base.DataSource = value;
            }
        }

        protected override void OnCellFormatting(DataGridViewCellFormattingEventArgs e)
        {
            object row = Rows[e.RowIndex].DataBoundItem;
            GridColumn column = Columns[e.ColumnIndex].Tag as GridColumn;
            if (column != null && column.UnboundType != UnboundColumnType.Bound)
                e.Value = mainView.GetValue(column, row, e.RowIndex);
            base.OnCellFormatting(e);
        }

        protected override void OnCellClick(DataGridViewCellEventArgs e)
        {
            if (e.RowIndex >= 0 && Columns[e.ColumnIndex].Name == CheckColumn)
                mainView.CheckMarks.SelectRow(e.RowIndex, !mainView.CheckMarks.IsSelected(Rows[e.RowIndex].DataBoundItem));
            base.OnCellClick(e);
        }

        /// <summary>A check mark's cell: its value is whether the selection holds its row.</summary>
        class CheckMarkCell : DataGridViewCheckBoxCell
        {
            protected override object GetValue(int rowIndex)
            {
                GridControl grid = (GridControl)DataGridView;
                return grid.mainView.CheckMarks.IsSelected(grid.Rows[rowIndex].DataBoundItem);
            }
        }

        protected override void OnColumnHeaderMouseClick(DataGridViewCellMouseEventArgs e)
        {
            if (Columns[e.ColumnIndex].Name == CheckColumn)
            {
                bool all = !mainView.CheckMarks.IsSelectedAll;
                for (int i = 0; i < Rows.Count; i++) mainView.CheckMarks.SelectRow(i, all);
            }
            base.OnColumnHeaderMouseClick(e);
        }
    }
}
