/*
 * Shows a read-only grid of summary lines, selected by whole rows, under a title label and reports
 * which groupings the user has selected. The owner sets m_anio, m_Mes and IsCancelledVisible and
 * then calls LoadPivotGridData. Selection changes during loading are ignored, so the owner calls
 * FocusedCellChanged afterwards. FocusedCellChanged rebuilds AgrupacionIdList from the selected
 * rows and raises AgrupacionChanged.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;

namespace AuditaNETConsumoZ.Controls
{
    /// <summary>
    /// The monthly summary: a line per grouping with its documents' count and total. Focusing
    /// lines raises AgrupacionChanged with their groupings in AgrupacionIdList.
    /// </summary>
    public class CTRL_GeneralAgrupacion : UserControl
    {
        public int m_anio;
        public string m_Mes;
        public bool IsCancelledVisible;
        public List<int> AgrupacionIdList = new List<int>();
        public DataGridView pivot;
        readonly Label TitulolabelControl;
        /// <summary>
        /// True only while LoadPivotGridData runs, so rebinding the grid and moving its current
        /// cell raise no AgrupacionChanged.
        /// </summary>
        bool m_Loading;

        public event EventHandler AgrupacionChanged;

        public CTRL_GeneralAgrupacion()
        {
            pivot = new DataGridView
            {
                Dock = DockStyle.Fill,
                ReadOnly = true,
                AllowUserToAddRows = false,
                AllowUserToDeleteRows = false,
                RowHeadersVisible = false,
                SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            };
            pivot.SelectionChanged += (sender, e) => { if (!m_Loading) FocusedCellChanged(); };
            TitulolabelControl = new Label { Dock = DockStyle.Top, Height = 24, TextAlign = System.Drawing.ContentAlignment.MiddleLeft };
            Controls.Add(pivot);
            // The Fill grid is added before the Top label, so WinForms docks the label first and
            // the grid takes the space below it.
            Controls.Add(TitulolabelControl);
        }

        public void LoadPivotGridData(DataTable data)
        {
            m_Loading = true;
            try
            {
                TitulolabelControl.Text = String.Format("Resumen de {0} {1}{2}", m_Mes, m_anio, IsCancelledVisible ? ", con canceladas" : "");
                pivot.DataSource = data;
                if (pivot.Columns.Contains("Total"))
                    pivot.Columns["Total"].DefaultCellStyle.Format = "c2";
                // Puts the first line in focus; with no rows there is no current cell and the
                // selection stays empty.
                if (pivot.Rows.Count > 0)
                    pivot.CurrentCell = pivot.Rows[0].Cells[0];
            }
            finally
            {
                m_Loading = false;
            }
        }

        public void FocusedCellChanged()
        {
            // Builds a new list on each call, so a reference kept from earlier still holds the old
            // ids. A missing AgrupacionId column or a DBNull value in it throws here.
            AgrupacionIdList = pivot.SelectedRows.Cast<DataGridViewRow>().Select(row => Convert.ToInt32(row.Cells["AgrupacionId"].Value)).ToList();
            if (AgrupacionChanged != null)
                AgrupacionChanged(this, EventArgs.Empty);
        }
    }
}
