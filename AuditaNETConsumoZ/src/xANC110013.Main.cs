/*
 * Holds the main form's state and starts its two background reads. Buscar calls reloadData, which
 * fetches the monthly summary. Callback_GralCallBack loads that summary into
 * ctrL_GeneralAgrupacion1 and triggers AgrupacionChanged, whose handler fetches the documents of
 * origins not yet read for that year and month. Callback_GralCallBack2 then shows those documents.
 * While a document read is pending, bEnableEvents stays cleared, so searches and grouping changes
 * are dropped. Document lists, tax tables and OrigenesConsultados accumulate across grouping
 * changes and are reset only when a new summary arrives.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using AuditaNETConsumoZ.Properties;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.GuardataConsumoZ.Core.BusinessLayer;
using LORVAVEX.MINETRA.Satellite.Current;
using LORVAVEX.MINETRA.Satellite.Current.EntityObjects;
using LORVAVEX.MINETRA.WinForms;
using LORVAVEX.PROCNASA.BackgroundTask;
using gMaestraInfo = LORVAVEX.MINETRA.Satelites.GuardataConsumoZ.Core.EntityObjects.CLS_gMaestraInfo;

namespace AuditaNETConsumoZ.Forms
{
    /// <summary>
    /// The monthly summary by grouping, the documents of the focused groupings, and the actions on
    /// the documents checked in the grid.
    /// </summary>
    public partial class xANC110013 : Form
    {
        /// <summary>An origin, year and month whose documents are already in the lists.</summary>
        struct OrigenStruct
        {
            public string Origen;
            public int Anio;
            public string Mes;
        }

        /// <summary>
        /// Columns shown only for payroll receipts; verifyGridLayout hides them for every other
        /// origin.
        /// </summary>
        static readonly string[] ColumnasNomina = { "ClaveNomina", "TipoNomina", "PeriodicidadPago", "FechaPago" };

        public CLS_CurrentSettings CurrentSettings { get; set; }
        public SatelliteType CurrentSatellite { get; set; }

        List<gMaestraInfo> m_gMaestraList = new List<gMaestraInfo>();
        List<gMaestraInfo> m_gMaestraVigeList = new List<gMaestraInfo>();
        List<gMaestraInfo> m_gMaestraCancList = new List<gMaestraInfo>();
        /// <summary>
        /// Origin, year and month entries already fetched. Default struct equality compares all
        /// three fields, so the same origin in another month counts as new.
        /// </summary>
        List<OrigenStruct> OrigenesConsultados = new List<OrigenStruct>();
        DataTable dtNombresImpuestos = new DataTable();
        DataTable dtFacturasImpuestos = new DataTable();
        List<string> columnasNuevas = new List<string>();
        GridCheckMarksSelection CheckMarkSelection;
        bool m_IsCancelledVisible = false;
        /// <summary>
        /// Cleared while a document read or a toolbar action runs; the handlers that check it
        /// ignore input until it is set again.
        /// </summary>
        bool bEnableEvents = true;
        int DataSetCounter = 0;

        public xANC110013()
        {
            InitializeComponent();
            // Adds check boxes to ImportGridView; the toolbar actions work on the rows checked
            // here.
            CheckMarkSelection = new GridCheckMarksSelection(ImportGridView);
            MonthComboBoxEdit.Items.AddRange(CLS_gMaestraBAL.Meses);
            // Selects the current month; the index and the month number differ by one, here and in
            // reloadData.
            MonthComboBoxEdit.SelectedIndex = DateTime.Today.Month - 1;
            AnioSpinEdit.EditValue = DateTime.Today.Year;
            OrigenlabelControl.Text = Settings.Default.Origenes;
        }

        void SearchSimpleButton_Click(object sender, EventArgs e)
        {
            if (bEnableEvents)
                reloadData();
        }

        /// <summary>Reads the monthly summary through a background task (Callback_GralCallBack).</summary>
        void reloadData()
        {
            // The editors are read into locals on the UI thread, so the task's delegate uses only
            // these copies.
            int anio = Convert.ToInt32(AnioSpinEdit.EditValue);
            int mes = MonthComboBoxEdit.SelectedIndex + 1;
            bool canceladas = m_IsCancelledVisible;
            string origen = OrigenlabelControl.Text;
            CLS_gMaestraBAL gMaestraBAL = CurrentSettings.m_gMaestraBAL;

            CLS_BackgroundTask task = new CLS_BackgroundTask(this);
            task.GralCallBack += Callback_GralCallBack;
            task.Run(report =>
            {
                report("Obteniendo el resumen mensual...");
                return gMaestraBAL.GetResumenMensual(anio, mes, canceladas, origen);
            });
        }

        /// <summary>
        /// Reads, through a background task (Callback_GralCallBack2), the documents of each origin
        /// not yet read for the summary's year and month.
        /// </summary>
        void ctrL_GeneralAgrupacion1_AgrupacionChanged(object sender, EventArgs e)
        {
            if (!bEnableEvents)
                return;
            // Cleared here and set again by Callback_GralCallBack2 on ERROR, after FINISHED, or
            // when it catches an exception.
            bEnableEvents = false;
            ctrL_GeneralAgrupacion1.pivot.Enabled = false;
            LoadingSplash.Show("Obteniendo los documentos...");

            int anio = ctrL_GeneralAgrupacion1.m_anio;
            string mes = ctrL_GeneralAgrupacion1.m_Mes;
            // Example: with label text 'Clientes','Proveedores' and 'Clientes' already read for
            // this month, only the 'Proveedores' entry remains. Trim removes spaces but keeps the
            // quotes.
            List<OrigenStruct> pendientes = OrigenlabelControl.Text.Split(',')
                .Select(x => new OrigenStruct { Origen = x.Trim(), Anio = anio, Mes = mes })
                .Where(x => !OrigenesConsultados.Contains(x)).ToList();
            // Entries are marked as read before the task runs; when every origin is already read,
            // origen is an empty string.
            OrigenesConsultados.AddRange(pendientes);
            string origen = string.Join(",", pendientes.Select(x => x.Origen));
            var fields = CurrentSettings.FieldsMaestra;

            CLS_BackgroundTask task = new CLS_BackgroundTask(this);
            task.GralCallBack += Callback_GralCallBack2;
            task.Run(report =>
            {
                report(String.Format("Obteniendo los documentos de {0} {1}...", mes, anio));
                return new CLS_gMaestraV2BAL().GetDocumentos(mes, anio, fields, origen);
            });
        }

        void SetProgramMessage(string message)
        {
            ProgramMessageStatusLabel.Text = message;
        }

        /// <summary>Rounds an amount to cents; the library already returns it in pesos.</summary>
        decimal ToCurrency(decimal value, gMaestraInfo info)
        {
            // AwayFromZero sends a midpoint such as 12.345 to 12.35 and -12.345 to -12.35, where
            // the default banker's rounding gives 12.34. Rounding a value that is already rounded
            // leaves it unchanged.
            return Math.Round(value, 2, MidpointRounding.AwayFromZero);
        }

        /// <summary>Shows the issuer's columns for suppliers, the receiver's otherwise, and the payroll columns for payroll receipts.</summary>
        void verifyGridLayout(string origen)
        {
            // Origins are compared exactly after trimming; any other origin shows the receiver
            // columns and hides the payroll columns.
            bool proveedores = origen.Trim() == "Proveedores";
            bool nomina = origen.Trim() == "Recibos de Nómina";
            foreach (GridColumn column in ImportGridView.Columns)
            {
                // Field names ending in Emisor or Receptor cover both the RFC and the name
                // columns. Columns that match no test, such as tax columns, keep their visibility.
                if (column.FieldName.EndsWith("Emisor"))
                    column.Visible = proveedores;
                else if (column.FieldName.EndsWith("Receptor"))
                    column.Visible = !proveedores;
                else if (ColumnasNomina.Contains(column.FieldName))
                    column.Visible = nomina;
            }
        }

        /// <summary>A tax column's value: the document's amount of that tax.</summary>
        void ImportGridView_CustomUnboundColumnData(object sender, CustomColumnDataEventArgs e)
        {
            gMaestraInfo info = e.Row as gMaestraInfo;
            // Only value requests for rows bound to gMaestraInfo are answered; set requests are
            // ignored.
            if (!e.IsGetData || info == null)
                return;
            decimal importe = 0;
            // Sums every tax row that has this document's ID and this column's tax name. For
            // example, rows of 16.00 and 4.00 give 20.00, and no rows give 0.
            foreach (DataRow row in dtFacturasImpuestos.Rows)
                if (Convert.ToInt32(row["NUM_DOC"]) == info.ID && Convert.ToString(row["IMP"]) == e.Column.FieldName)
                    importe += Convert.ToDecimal(row["Importe"]);
            e.Value = importe;
        }
    }
}
