/*
 * Handles the two background-task callbacks and the toolbar actions of the main form.
 * Callback_GralCallBack loads the monthly summary and resets the cached documents.
 * Callback_GralCallBack2 merges each document read into those caches, rebuilds the tax columns and
 * binds the documents of the selected groupings to ImportGridView. The toolbar handlers work on
 * the rows checked through CheckMarkSelection and share bEnableEvents with the callbacks: each
 * clears it on entry and restores it in finally, so a second click is dropped while one runs.
 * Cancelling and toggling cancelled documents rerun the search through SearchSimpleButton, which
 * needs bEnableEvents set at that moment.
 */
using DevExpress.XtraEditors;
using LORVAVEX.MINETRA.Satellite.Current;
using LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects;
using LORVAVEX.MINETRA.Satelites.GuardataConsumoZ.Core.BusinessLayer;
using LORVAVEX.MINETRA.Satelites.GuardataConsumoZ.Core.EntityObjects;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.BackgroundTask;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Windows.Forms;
using System.Linq;

using gMaestraInfo = LORVAVEX.MINETRA.Satelites.GuardataConsumoZ.Core.EntityObjects.CLS_gMaestraInfo;
using GuardataMaestraInfo = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo;
using DevExpress.XtraGrid.Columns;
using LORVAVEX.MINETRA.Satellite.Current.EntityObjects;
using LORVAVEX.MINETRA.WinForms;
using DevExpress.XtraBars;
using DevExpress.XtraSplashScreen;
using DevExpress.XtraGrid.Views.Grid;
using AuditaNETConsumoZ.Controls;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.Data;
using AuditaNETConsumoZ.Properties;

namespace AuditaNETConsumoZ.Forms
{
    public partial class xANC110013
    {
        #region CallBacks
        /// <summary>
        /// Handles reloadData's task. The steps ERROR, MESSAGE and FINISHED are acted on and any
        /// other step is ignored; exceptions end in a message box.
        /// </summary>
        void Callback_GralCallBack(object sender, CLS_BackgroundResponse e)
        {
            try
            {
                switch (e.Response.StepCustom)
                {
                    case "ERROR":
                        // ERROR only reports the problem; the summary and the caches keep their
                        // previous contents.
                        MessageBox.Show(String.Format("El proceso terminó con error: {0}", e.Response.MssgError), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        break;
                    case "MESSAGE":
                        // Add current message to the messages panel
                        SetProgramMessage(e.Response.StrValue);
                        break;
                    case "FINISHED":
                        // A new summary discards every cached document, tax table and read origin,
                        // so the next grouping change fetches all origins again with the current
                        // options.
                        m_gMaestraCancList = new List<gMaestraInfo>();
                        m_gMaestraVigeList = new List<gMaestraInfo>();
                        OrigenesConsultados = new List<OrigenStruct>();
                        dtNombresImpuestos = new DataTable();
                        dtFacturasImpuestos = new DataTable();
                        // The year, month and cancelled flag are read from the editors when the
                        // result arrives, and they feed the control's title.
                        ctrL_GeneralAgrupacion1.m_anio = Convert.ToInt32(AnioSpinEdit.EditValue);
                        ctrL_GeneralAgrupacion1.m_Mes = MonthComboBoxEdit.SelectedItem.ToString();
                        ctrL_GeneralAgrupacion1.IsCancelledVisible = m_IsCancelledVisible;
                        ctrL_GeneralAgrupacion1.LoadPivotGridData(e.Response.Obj as DataTable);
                        // LoadPivotGridData suppresses selection events, so this call is what
                        // raises AgrupacionChanged and starts the document read.
                        ctrL_GeneralAgrupacion1.FocusedCellChanged();
                        break;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(String.Format("Callback_GralCallBack: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }
        #endregion

        #region CallBack2

        /// <summary>
        /// Handles the document task started by ctrL_GeneralAgrupacion1_AgrupacionChanged. ERROR,
        /// FINISHED and a caught exception each set bEnableEvents again, while MESSAGE leaves it
        /// cleared.
        /// </summary>
        void Callback_GralCallBack2(object sender, CLS_BackgroundResponse e)
        {
            try
            {
                switch (e.Response.StepCustom)
                {
                    case "ERROR":
                        SetProgramMessage(String.Empty);
                        LoadingSplash.Hide();
                        MessageBox.Show(String.Format("El proceso terminó con error: {0}", e.Response.MssgError), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        bEnableEvents = true;
                        break;
                    case "MESSAGE":
                        // Add current message to the messages panel
                        SetProgramMessage(e.Response.StrValue);
                        break;
                    case "FINISHED":
                        try
                        {
                            // The grid is emptied first; it is rebound below only when there are
                            // both documents and selected groupings.
                            ImportGridControl.DataSource = null;
                            if (ctrL_GeneralAgrupacion1.AgrupacionIdList.Count == 0)
                            {
                                // With no selected grouping, the workers button is disabled and
                                // the grid stays empty.
                                TrabajadoresEspiritbarButtonItem.Enabled = false;
                            }

                            var returns = e.Response.Obj as Dictionary<string, object>;
                            // Merge adds this read's rows to the tables kept since the last
                            // summary, so the tax names and amounts of origins read earlier stay
                            // available.
                            dtNombresImpuestos.Merge(returns["NOMBRES_IMPUESTOS"] as DataTable);
                            dtFacturasImpuestos.Merge(returns["FACTURAS_IMPUESTOS"] as DataTable);


                            #region Generar columnas de nombres
                            if (dtNombresImpuestos != null)
                            {
                                if (dtNombresImpuestos.Rows.Count > 0)
                                {
                                    // Every accumulated tax name is processed on each read, so
                                    // existing tax columns are removed and added again at the end
                                    // of the grid.
                                    foreach (DataRow drNombresImpuestos in dtNombresImpuestos.Rows)
                                    {
                                        string fieldName = drNombresImpuestos["IMP"].ToString();
                                        int existingColumnIndex = 0;
                                        // Searches from the last column backwards for one with
                                        // this tax name. An index of 0 counts as no match; column
                                        // 0 is the designer's ID column.
                                        foreach (GridColumn gridColumn in ImportGridView.Columns.Reverse())
                                        {
                                            if (fieldName == gridColumn.FieldName)
                                            {
                                                existingColumnIndex = gridColumn.AbsoluteIndex;
                                                break;
                                            }
                                        }

                                        if (existingColumnIndex != 0)
                                        {
                                            // A tax name equal to a designer field other than ID
                                            // also removes that designer column, and the tax
                                            // column below takes its place.
                                            ImportGridView.Columns.RemoveAt(existingColumnIndex);
                                        }

                                        GridColumn ImpuestoColumn = ImportGridView.Columns.AddField(fieldName);
                                        ImpuestoColumn.Name = fieldName;
                                        ImpuestoColumn.Caption = fieldName;
                                        ImpuestoColumn.Visible = true;
                                        ImpuestoColumn.FieldName = fieldName;
                                        // UnboundType makes the grid ask
                                        // ImportGridView_CustomUnboundColumnData for each cell
                                        // instead of reading a property of the row.
                                        ImpuestoColumn.UnboundType = DevExpress.Data.UnboundColumnType.Decimal;
                                        ImpuestoColumn.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                                        ImpuestoColumn.DisplayFormat.FormatString = "c2";

                                        ImpuestoColumn.SummaryItem.FieldName = ImpuestoColumn.FieldName;
                                        ImpuestoColumn.SummaryItem.DisplayFormat = "{0:C}";
                                        ImpuestoColumn.SummaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum;

                                        // Removing the handler before adding it keeps exactly one
                                        // subscription, however many tax columns are created.
                                        ImportGridView.CustomUnboundColumnData -= ImportGridView_CustomUnboundColumnData;
                                        ImportGridView.CustomUnboundColumnData += ImportGridView_CustomUnboundColumnData;
                                        columnasNuevas.Add(ImpuestoColumn.FieldName);
                                    }
                                }
                            }
                            #endregion

                            // Missing or empty lists leave the caches unchanged; non-empty ones
                            // are appended, so the documents of every origin read for this summary
                            // accumulate.
                            var vigentesList = returns["VIGENTES_LIST"] as List<gMaestraInfo>;
                            var canceladosList = returns["CANCELADOS_LIST"] as List<gMaestraInfo>;
                            if (vigentesList != null && vigentesList.Count > 0)
                                m_gMaestraVigeList.AddRange(vigentesList);

                            if (canceladosList != null && canceladosList.Count > 0)
                                m_gMaestraCancList.AddRange(canceladosList);

                            // Concatenate cancelled and not cancelled
                            m_gMaestraList = new List<gMaestraInfo>();

                            // FindAll returns a new list, so appending cancelled documents below
                            // doesn't change m_gMaestraVigeList. Current documents with an ID of 0
                            // or less are dropped; cancelled ones aren't filtered.
                            if (m_gMaestraVigeList != null && m_gMaestraVigeList.Count > 0)
                                m_gMaestraList = m_gMaestraVigeList.FindAll(x => x.ID > 0);

                            if (m_gMaestraCancList != null && m_gMaestraCancList.Count > 0)
                                if (m_IsCancelledVisible)
                                    m_gMaestraList.AddRange(m_gMaestraCancList);

                            // Order by ID
                            m_gMaestraList.Sort((x, y) => x.ID.CompareTo(y.ID));

                            //-- Remove unselected nodes and load documents on grid
                            if (m_gMaestraList != null && m_gMaestraList.Count > 0 && ctrL_GeneralAgrupacion1.AgrupacionIdList != null && ctrL_GeneralAgrupacion1.AgrupacionIdList.Count > 0)
                            {
                                // Reached only when there are documents and at least one selected
                                // grouping.
                                Cursor = Cursors.WaitCursor;
                                string origen = string.Empty;
                                string tipoComprobante = string.Empty;

                                // Checks from the previous binding are cleared before the new list
                                // is bound.
                                CheckMarkSelection.ClearSelection();

                                List<gMaestraInfo> gMaestraList = new List<gMaestraInfo>();


                                // List<int>.Reverse works in place on the control's own list, so
                                // groupings are walked in the opposite order of SelectedRows. The
                                // stored list stays reversed until FocusedCellChanged rebuilds it.
                                ctrL_GeneralAgrupacion1.AgrupacionIdList.Reverse();
                                // Disabled first, then enabled only if some selected document is a
                                // payroll receipt whose TipoComprobante equals egreso exactly,
                                // case included.
                                TrabajadoresEspiritbarButtonItem.Enabled = false;

                                foreach (int Agrupacion in ctrL_GeneralAgrupacion1.AgrupacionIdList)
                                {
                                    // Documents are matched to groupings by AgrupacionId; a
                                    // grouping with no loaded documents adds nothing.
                                    List<gMaestraInfo> SelectedMaestraList = m_gMaestraList.FindAll(x => x.AgrupacionId == Agrupacion);
                                    if (SelectedMaestraList != null && SelectedMaestraList.Count > 0)
                                    {
                                        // Conversion
                                        foreach (var info in SelectedMaestraList)
                                        {


                                            if (info.Origen.Trim() == "Recibos de Nómina" && string.Equals(info.TipoComprobante, "egreso"))
                                                TrabajadoresEspiritbarButtonItem.Enabled = true;

                                            // Amounts are rounded in place on the cached objects;
                                            // because rounding twice gives the same value, showing
                                            // the same documents again leaves them unchanged.
                                            info.Total = ToCurrency(info.Total, info);
                                            info.Subtotal = ToCurrency(info.Subtotal, info);
                                            info.Iva = ToCurrency(info.Iva, info);
                                            info.Descuento = ToCurrency(info.Descuento, info);
                                            info.SeConvirtioMXN = true;
                                            gMaestraList.Add(info);
                                            // The last document's origin wins, so with mixed
                                            // origins verifyGridLayout uses the origin of the last
                                            // document processed.
                                            origen = info.Origen;
                                            tipoComprobante = info.TipoComprobante.Trim().ToUpper();
                                        }
                                    }
                                }

                                //-- Configure gridview
                                if (!String.IsNullOrEmpty(origen))
                                {
                                    // Skipped when no origin was recorded, which leaves the column
                                    // layout as it was.
                                    verifyGridLayout(origen);
                                }

                                //-- Load datasource
                                ImportGridControl.DataSource = gMaestraList;
                                ImportGridView.ExpandAllGroups();
                            }

                            // With the setting on, only TrabajadoresEspiritbarButtonItem becomes
                            // visible; ExportarEspiritbarButtonItem keeps the designer's Never.
                            if (CurrentSettings.ImportEspirit)
                                TrabajadoresEspiritbarButtonItem.Visibility = BarItemVisibility.Always;
                            else
                            {
                                ExportarEspiritbarButtonItem.Visibility = BarItemVisibility.Never;
                                TrabajadoresEspiritbarButtonItem.Visibility = BarItemVisibility.Never;
                            }

                        }
                        catch (Exception Ex)
                        {
                            // An exception here runs the finally below first, which restores
                            // events, the pivot and the splash, and then reaches the outer catch
                            // that shows it.
                            throw Ex;
                        }
                        finally
                        {
                            bEnableEvents = true;
                            SetProgramMessage(String.Empty);
                            ctrL_GeneralAgrupacion1.pivot.Enabled = true;
                            LoadingSplash.Hide();
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                SetProgramMessage(String.Empty);
                LoadingSplash.Hide();
                MessageBox.Show(String.Format("Callback_GralCallBack2: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information);
                bEnableEvents = true;
            }
            finally
            {
                // Runs on every step, MESSAGE included, so the wait cursor set during FINISHED is
                // reset.
                Cursor = Cursors.Default;
            }
        }
        #endregion 

        #region Events
        /// <summary>
        /// Opens xANC140010 modally with the checked documents; with no checks it does nothing.
        /// </summary>
        private void AgrupacionBarButtonItem_ItemClick(object sender, ItemClickEventArgs e)
        {
            if (bEnableEvents)
            {
                // Inside this branch the flag is true, so negating it clears it; finally sets it
                // back.
                bEnableEvents = !bEnableEvents;
                this.Cursor = Cursors.WaitCursor;
                try
                {
                    if (CheckMarkSelection != null && CheckMarkSelection.SelectedCount > 0)
                    {
                        List<GuardataMaestraInfo> SelectedList = new List<GuardataMaestraInfo>();
                        // Each checked row is cast with as, so a row that isn't a
                        // GuardataMaestraInfo enters the list as null.
                        for (int Index = 0; Index < CheckMarkSelection.SelectedCount; Index++)
                            SelectedList.Add(CheckMarkSelection.GetSelectedRow(Index) as GuardataMaestraInfo);

                        if (SelectedList.Count > 0)
                        {
                            using (xANC140010 form = new xANC140010())
                            {
                                form.gMaestraInfoList = SelectedList;
                                form.CurrentSettings = this.CurrentSettings;
                                form.ShowDialog();
                            }
                            // Checks are cleared only after the dialog closes; its result isn't
                            // examined.
                            CheckMarkSelection.ClearSelection();
                        }
                    }
                }
                catch (Exception Ex)
                {
                    MessageBox.Show(Ex.Message + Environment.NewLine + Ex.StackTrace, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                finally
                {
                    bEnableEvents = true;
                    this.Cursor = Cursors.Default;
                }
            }
        }

        /// <summary>
        /// After confirmation, passes the checked documents, the business object and the satellite
        /// type to xANC150010, then refreshes the summary.
        /// </summary>
        private void CambiarañoBarButtonItem_ItemClick(object sender, ItemClickEventArgs e)
        {
            if (bEnableEvents)
            {
                bEnableEvents = !bEnableEvents;
                this.Cursor = Cursors.WaitCursor;
                try
                {
                    if (CheckMarkSelection != null && CheckMarkSelection.SelectedCount > 0)
                    {
                        if (MessageBox.Show("Confirma que desea mover los registros seleccionados a otro ejercicio?", "Información", MessageBoxButtons.YesNo, MessageBoxIcon.Information) == System.Windows.Forms.DialogResult.Yes)
                        {
                            List<GuardataMaestraInfo> SelectedList = new List<GuardataMaestraInfo>();
                            for (int Index = 0; Index < CheckMarkSelection.SelectedCount; Index++)
                                SelectedList.Add(CheckMarkSelection.GetSelectedRow(Index) as GuardataMaestraInfo);

                            if (SelectedList.Count > 0)
                            {
                                using (xANC150010 form = new xANC150010())
                                {
                                    form.gMaestraInfoList = SelectedList;
                                    form.gMaestraBal = CurrentSettings.m_gMaestraBAL;
                                    form.CurrentSatellite = this.CurrentSatellite;
                                    form.ShowDialog();
                                }
                                // reloadData is called directly because bEnableEvents is cleared
                                // here and SearchSimpleButton_Click would ignore the request. It
                                // only starts the task, so finally runs before the summary
                                // arrives.
                                reloadData();
                            }
                        }
                    }
                }
                catch (Exception Ex)
                {
                    MessageBox.Show(Ex.Message + Environment.NewLine + Ex.StackTrace, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                finally
                {
                    bEnableEvents = true;
                    this.Cursor = Cursors.Default;
                }
            }
        }

        /// <summary>
        /// Toggles the preview row under each document; the designer binds that row to
        /// ClaveProdServ.
        /// </summary>
        private void ShowInfobarButtonItem_ItemClick(object sender, ItemClickEventArgs e)
        {
            if (ImportGridView.OptionsView.ShowPreview)
            {
                ImportGridView.OptionsView.ShowPreview = false;
            }
            else
            {
                ImportGridView.OptionsView.ShowPreview = true;
            }
        }

        private void CancelarbarButtonItem_ItemClick(object sender, ItemClickEventArgs e)
        {
            if (bEnableEvents)
            {
                bEnableEvents = !bEnableEvents;
                this.Cursor = Cursors.WaitCursor;
                try
                {
                    // Nothing happens, and no prompt appears, when no row is checked or when
                    // CheckMarkSelection.IsSelectedAll is true.
                    if ((CheckMarkSelection != null && CheckMarkSelection.SelectedCount > 0) && !CheckMarkSelection.IsSelectedAll)
                    {
                        if (MessageBox.Show("Confirma que desea cancelar los documentos seleccionados?", "Información", MessageBoxButtons.YesNo, MessageBoxIcon.Information) == System.Windows.Forms.DialogResult.Yes)
                        {
                            for (int Index = 0; Index < CheckMarkSelection.SelectedCount; Index++)
                            {
                                // Rows that aren't GuardataMaestraInfo come back null from as and
                                // are skipped.
                                GuardataMaestraInfo info = (CheckMarkSelection.GetSelectedRow(Index) as GuardataMaestraInfo);

                                if (info != null)
                                {
                                    // The object is marked cancelled, with the current time,
                                    // before CancelOnSatellite receives it together with
                                    // CurrentSettings.FieldsMaestra.
                                    info.Cancelado = true;
                                    info.Informacion = "Cancelado";
                                    info.FechaCambioEstatus = DateTime.Now;

                                    // Set document to cancelled
                                    if (CurrentSettings.m_gMaestraBAL.CancelOnSatellite(info, CurrentSettings.FieldsMaestra)) // Cancel document on Cosoft.guardata schema
                                    {
                                        // On success a log entry named from serie and folio is
                                        // pushed; for example, serie A and folio 123 give
                                        // A123.xml.
                                        if (CurrentSatellite == SatelliteType.AuditaNET)
                                            CLS_BitacoraBAL.PushBitacora("Canceladas", String.Format("{0}{1}.xml", info.Serie, info.Folio), String.Empty, 0, "Cancelada OK", info.Origen, "");
                                        else
                                            CLS_BitacoraBAL.PushBitacora("Canceladas", String.Format("{0}{1}.xml", info.Serie, info.Folio), String.Empty, 0, "Cancelada OK", info.Origen, "");
                                    }
                                    else
                                        MessageBox.Show(String.Format("No se pudo cancelar el documento {0}{1}.", info.Serie, info.Folio), "Información", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                }
                            }

                            bEnableEvents = true;
                            // The flag is set just before PerformClick because
                            // SearchSimpleButton_Click checks it during that call; the search then
                            // only starts the summary task.
                            SearchSimpleButton.PerformClick();
                            bEnableEvents = false; // Prevents user from clicking button 2x when cancelling
                        }
                    }
                }
                catch (Exception Ex)
                {
                    MessageBox.Show(Ex.Message + Environment.NewLine + Ex.StackTrace, "Infromación", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                finally
                {
                    bEnableEvents = true;
                    this.Cursor = Cursors.Default;
                }
            }

        }

        private void ShowCancelledbarButtonItem_ItemClick_OLD(object sender, ItemClickEventArgs e)
        {
            try
            {
                if (m_IsCancelledVisible)
                {
                    m_IsCancelledVisible = false;
                    ShowCancelledbarButtonItem.Caption = "Mostrar canceladas";
                }
                else
                {
                    m_IsCancelledVisible = true;
                    ShowCancelledbarButtonItem.Caption = "Ocultar canceladas";
                }

                this.Cursor = Cursors.WaitCursor;

                if (!splashScreenManager1.IsSplashFormVisible)
                    splashScreenManager1.ShowWaitForm();

                splashScreenManager1.SetWaitFormDescription("Obteniendo el resumen mensual...");

                //-- Reload main pivotgrid
                ctrL_GeneralAgrupacion1.m_anio = Convert.ToInt32(AnioSpinEdit.EditValue);
                ctrL_GeneralAgrupacion1.m_Mes = MonthComboBoxEdit.SelectedItem.ToString();
                ctrL_GeneralAgrupacion1.IsCancelledVisible = m_IsCancelledVisible;
                ctrL_GeneralAgrupacion1.LoadPivotGridData(CurrentSettings.m_gMaestraBAL.GetResumenMensual(Convert.ToInt32(AnioSpinEdit.EditValue), MonthComboBoxEdit.SelectedIndex + 1, m_IsCancelledVisible, OrigenlabelControl.Text));
                
                ctrL_GeneralAgrupacion1.FocusedCellChanged();

              
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message + Environment.NewLine + Ex.StackTrace, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            finally
            {
                if (splashScreenManager1.IsSplashFormVisible)
                    splashScreenManager1.CloseWaitForm();

                this.Cursor = Cursors.Default;
            }
        }

        /// <summary>
        /// Flips the cancelled flag and the caption, then reruns the search. The new flag reaches
        /// reloadData and, once the summary arrives, the control's title and the document list.
        /// </summary>
        private void ShowCancelledbarButtonItem_ItemClick(object sender, ItemClickEventArgs e)
        {

            if (bEnableEvents)
            {

                bEnableEvents = false;

                try
                {
                    m_IsCancelledVisible = !m_IsCancelledVisible;
                    // True gives Ocultar canceladas, false gives Mostrar canceladas.
                    ShowCancelledbarButtonItem.Caption = (m_IsCancelledVisible ? "Ocultar" : "Mostrar") + " canceladas";

                    // Set before PerformClick so that SearchSimpleButton_Click runs the search; it
                    // stays set afterwards.
                    bEnableEvents = true;
                    SearchSimpleButton.PerformClick();
                }
                catch (Exception Ex)
                {
                    MessageBox.Show(Ex.Message + Environment.NewLine + Ex.StackTrace, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                finally
                {
                    if (splashScreenManager1.IsSplashFormVisible)
                        splashScreenManager1.CloseWaitForm();

                    this.Cursor = Cursors.Default;
                }
            }

        }
        #endregion

        #region Datatable
        /// <summary>
        /// Adds DataSetCounter as a suffix to the relation's name and its child table's name, then
        /// advances the counter. For example, with counter 2 a child table Detalle becomes Detalle2
        /// and the next relation gets 3. The casts require CollectionChangeEventArgs holding a
        /// DataRelation.
        /// </summary>
        private void Relations_CollectionChanged(object sender, EventArgs e)
        {
            System.ComponentModel.CollectionChangeEventArgs args = (System.ComponentModel.CollectionChangeEventArgs)e;
            DataRelation relation = (DataRelation)args.Element;
            relation.ChildTable.TableName = relation.ChildTable.TableName + DataSetCounter;
            relation.RelationName = relation.RelationName + DataSetCounter;
            DataSetCounter++;
        }
        #endregion
    }
}
