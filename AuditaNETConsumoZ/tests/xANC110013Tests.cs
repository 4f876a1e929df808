/*
 * Drives the main window end to end against a new database file built from schema.sql and seeded
 * by Doc with four documents. The constructor points the settings at that file, shows the form and
 * sets the year and month filters. Tests act through the form's private fields, which Get reads by
 * reflection. Because the form works through the message loop, Load and WaitFor pump it until the
 * status label clears. Answer handles modal dialogs from a timer, so it must be started before the
 * action that opens them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using AuditaNETConsumoZ;
using AuditaNETConsumoZ.Controls;
using AuditaNETConsumoZ.Forms;
using AuditaNETConsumoZ.Properties;
using DevExpress.XtraBars;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Views.Grid;
using LORVAVEX.MINETRA.WinForms;
using LORVAVEX.PROCNASA;
using LORVAVEX.PROCNASA.DataAccess;
using Xunit;
using gMaestraInfo = LORVAVEX.MINETRA.Satelites.GuardataConsumoZ.Core.EntityObjects.CLS_gMaestraInfo;

public class xANC110013Tests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test, so every test gets its own empty file in the temp
    /// folder.
    /// </summary>
    readonly string Db = "Data Source=" + Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".db");
    readonly xANC110013 Form;
    readonly List<string> Answered = new List<string>();

    public xANC110013Tests()
    {
        SqlHelper.ExecuteNonQuery(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")), Db);
        // Documents 1 and 2 form grouping 1 of Clientes, 3 is grouping 2 of Proveedores, and 4 is
        // a cancelled grouping-1 document. Document 2 is 11.6 USD at a rate of 20, so 232 pesos.
        Doc(1, 1, "Clientes", "A", "101", "MXN", 1, 116, 0, "84111506", "01010101");
        Doc(2, 1, "Clientes", "A", "102", "USD", 20, 11.6, 0, "43211500");
        Doc(3, 2, "Proveedores", "P", "9", "MXN", 1, 580, 0, "50202306");
        Doc(4, 1, "Clientes", "A", "103", "MXN", 1, 232, 1, "84111506");
        // A second tax line for document 3, which the ISR column sum of 50 checks.
        SqlHelper.ExecuteNonQuery("INSERT INTO gMaestraSAT_Impuestos VALUES (3, 'ISR', 50)", Db);
        Settings.Default.ConnectionString = Db;
        Settings.Default.Iniciales = "JP";
        Form = Program.CreateMainForm();
        Form.Show();
        // Doc writes every document with Año 2024 and Mes 'Enero'; these filters are set before
        // any search.
        Get<SpinEdit>("AnioSpinEdit").EditValue = 2024;
        Get<ComboBoxEdit>("MonthComboBoxEdit").SelectedIndex = 0;
    }

    public void Dispose()
    {
        Form.Dispose();
    }

    void Doc(int id, int agrupacion, string origen, string serie, string folio, string moneda, double tipoDeCambio, double total, int cancelado, params string[] claves)
    {
        // Subtotal and Iva assume 16% tax: total 116 gives subtotal 100 and Iva 16. Document 2's
        // 11.6 gives Iva 1.6, which is 32 pesos at 20, hence the IVA sum of 48.
        SqlHelper.ExecuteNonQuery("INSERT INTO gMaestraSAT (NUM_DOC, AgrupacionId, Año, Mes, Origen, TipoComprobante, Serie, Folio, Subtotal, Iva, Total, Moneda, TipoDeCambio, Cancelado) VALUES (@p0, @p1, 2024, 'Enero', @p2, 'Ingreso', @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
            Db, id, agrupacion, origen, serie, folio, total / 1.16, total - total / 1.16, total, moneda, tipoDeCambio, cancelado);
        // The header row, keyed id + 10, ties the document to one detail row per clave. Document
        // 1's claves come back as '01010101,84111506', the reverse of the insert order.
        SqlHelper.ExecuteNonQuery("INSERT INTO gComprobanteSATENC VALUES (@p0, @p1)", Db, id + 10, id);
        SqlHelper.ExecuteNonQuery("INSERT INTO gMaestraSAT_Impuestos VALUES (@p0, 'IVA', @p1)", Db, id, total - total / 1.16);
        foreach (string clave in claves)
            SqlHelper.ExecuteNonQuery("INSERT INTO gComprobanteSATDET VALUES (@p0, @p1)", Db, id + 10, clave);
    }

    T Get<T>(string name)
    {
        return (T)typeof(xANC110013).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(Form);
    }

    object Scalar(string sql)
    {
        // Returns a long, so assertions compare with long literals such as 7L.
        return Convert.ToInt64(SqlHelper.ExecuteScalar(sql, Db));
    }

    static void WaitFor(Func<bool> done)
    {
        Stopwatch watch = Stopwatch.StartNew();
        while (!done())
        {
            // After 30 seconds it fails with each open form's type, title and message box text,
            // showing which dialog blocked the wait.
            if (watch.Elapsed.TotalSeconds > 30) throw new TimeoutException(string.Join(";", Application.OpenForms.Cast<Form>().Select(f => f.GetType().Name + ":" + f.Text + ":" + f.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic)?.GetValue(f))));
            // DoEvents runs queued messages, timers and dialogs on this thread, which lets the
            // form finish its work.
            Application.DoEvents();
            System.Threading.Thread.Sleep(10);
        }
    }

    /// <summary>Does the action, then waits until the window has loaded the documents again and cleared its message.</summary>
    void Load(Action action)
    {
        ToolStripStatusLabel message = Get<ToolStripStatusLabel>("ProgramMessageStatusLabel");
        int loads = 0;
        // A load counts when the status label turns empty. The handler is attached before the
        // action, so a clear that happens inside the action counts too.
        EventHandler loaded = (sender, e) => { if (message.Text == "") loads++; };
        message.TextChanged += loaded;
        action();
        WaitFor(() => loads > 0);
        message.TextChanged -= loaded;
    }

    void Search()
    {
        Load(() => Get<SimpleButton>("SearchSimpleButton").PerformClick());
    }

    /// <summary>Answers the next modal windows in turn: each step acts on one; the text of message boxes goes to Answered.</summary>
    void Answer(params Action<Form>[] steps)
    {
        // A Windows Forms timer ticks on the UI thread even while a modal dialog runs its own
        // loop, so it can act on the dialog the test is blocked in.
        Timer timer = new Timer { Interval = 50 };
        HashSet<Form> done = new HashSet<Form>();
        int step = 0;
        timer.Tick += (sender, e) =>
        {
            // Takes the first visible modal form not yet answered; done keeps a closing dialog
            // from taking a second step.
            Form modal = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal && f.Visible && !done.Contains(f));
            if (modal == null) return;
            done.Add(modal);
            FieldInfo text = modal.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
            // Only message boxes have msgbox_text, so other dialogs add nothing to Answered.
            if (text != null) Answered.Add((string)text.GetValue(modal));
            steps[step++](modal);
            if (step == steps.Length) timer.Stop();
        };
        timer.Start();
    }

    static IEnumerable<Control> All(Control parent)
    {
        return parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));
    }

    static Action<Form> Click(string button, int value = 0)
    {
        return form =>
        {
            // Every spin editor in the dialog is set to value, 0 by default, before the first
            // Button with that text is clicked. First throws when there is no such button.
            foreach (SpinEdit spin in All(form).OfType<SpinEdit>()) spin.EditValue = value;
            All(form).OfType<Button>().First(b => b.Text == button).PerformClick();
        };
    }

    List<gMaestraInfo> Documents()
    {
        return (Get<GridControl>("ImportGridControl").DataSource as List<gMaestraInfo>) ?? new List<gMaestraInfo>();
    }

    string Summary()
    {
        DataTable table = (DataTable)Get<CTRL_GeneralAgrupacion>("ctrL_GeneralAgrupacion1").pivot.DataSource;
        // Each pivot row becomes grouping:count:total, with the total to at most two decimals,
        // e.g. '1:2:348'.
        return string.Join(" ", table.Rows.Cast<DataRow>().Select(r => string.Format("{0}:{1}:{2:0.##}", r["AgrupacionId"], r["Documentos"], Convert.ToDecimal(r["Total"]))));
    }

    void Check(params int[] ids)
    {
        GridControl grid = Get<GridControl>("ImportGridControl");
        // Rows whose document is not listed keep their current mark.
        for (int i = 0; i < grid.Rows.Count; i++)
            if (ids.Contains(((gMaestraInfo)grid.Rows[i].DataBoundItem).ID))
                Get<GridCheckMarksSelection>("CheckMarkSelection").SelectRow(i, true);
    }

    void Press(string button)
    {
        Get<BarButtonItem>(button).PerformClick();
    }

    [Fact]
    public void Summary_LoadsALinePerGroupingWithItsCountAndTotalInPesos()
    {
        Search();
        // Grouping 1 is documents 1 and 2: 116 + 232 = 348. Cancelled document 4 is left out.
        Assert.Equal("1:2:348 2:1:580", Summary());
    }

    [Fact]
    public void Summary_ShowsTheErrorWhenTheDatabaseFails()
    {
        // A new empty file has no tables, so the search fails. The click isn't wrapped in Load,
        // since the test waits for the error box instead.
        GLOBAL.CONFIG.SystemConnectionString = "Data Source=" + Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".db");
        Answer(Click("OK"));
        Get<SimpleButton>("SearchSimpleButton").PerformClick();
        WaitFor(() => Answered.Count > 0);
        Assert.StartsWith("El proceso terminó con error: ", Answered[0]);
        Assert.Contains("no such table", Answered[0]);
    }

    [Fact]
    public void Documents_OfTheFocusedGroupingLoadInPesosWithTaxesAndTheirOriginsLayout()
    {
        Search();
        Assert.Equal(new[] { 1, 2 }, Documents().Select(d => d.ID));
        // Document 2 shows 232, its 11.6 USD times the rate of 20.
        Assert.Equal(232m, Documents()[1].Total);
        Assert.Equal("01010101,84111506", Documents()[0].ClaveProdServ);
        GridView view = Get<GridView>("ImportGridView");
        Assert.Equal(48m, view.Columns.First(c => c.FieldName == "IVA").SummaryItem.SummaryValue);
        Assert.True(view.Columns.First(c => c.FieldName == "RFCReceptor").Visible);

        DataGridView pivot = Get<CTRL_GeneralAgrupacion>("ctrL_GeneralAgrupacion1").pivot;
        Load(() => pivot.CurrentCell = pivot.Rows[1].Cells[0]);
        Assert.Equal(new[] { 3 }, Documents().Select(d => d.ID));
        Assert.Equal(50m, view.Columns.First(c => c.FieldName == "ISR").SummaryItem.SummaryValue);
        Assert.True(view.Columns.First(c => c.FieldName == "RFCEmisor").Visible);
        Assert.False(view.Columns.First(c => c.FieldName == "RFCReceptor").Visible);
        // After two loads, the unbound column handler is attached once, not once per load.
        Assert.Single(((Delegate)typeof(GridView).GetField("CustomUnboundColumnData", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(view)).GetInvocationList());
    }

    [Fact]
    public void Documents_AreReadOncePerOriginUntilTheNextSummary()
    {
        Search();
        // Inserted after the summary, so it appears only after the next Search, even when grouping
        // 1 is focused again.
        Doc(5, 1, "Clientes", "A", "104", "MXN", 1, 10, 0, "84111506");
        DataGridView pivot = Get<CTRL_GeneralAgrupacion>("ctrL_GeneralAgrupacion1").pivot;
        Load(() => pivot.CurrentCell = pivot.Rows[1].Cells[0]);
        Load(() => pivot.CurrentCell = pivot.Rows[0].Cells[0]);
        Assert.Equal(new[] { 1, 2 }, Documents().Select(d => d.ID));
        Search();
        Assert.Equal(new[] { 1, 2, 5 }, Documents().Select(d => d.ID));
    }

    [Fact]
    public void Agrupacion_SavesTheCheckedDocumentsInTheGroupingChosen()
    {
        Search();
        Check(2);
        // Answer goes first because Press doesn't return until the dialog it opens is closed.
        Answer(Click("Aceptar", 7));
        Press("AgrupacionBarButtonItem");
        Assert.Equal(7L, Scalar("SELECT AgrupacionId FROM gMaestraSAT WHERE NUM_DOC = 2"));
        Assert.Equal(1L, Scalar("SELECT AgrupacionId FROM gMaestraSAT WHERE NUM_DOC = 1"));
        Assert.Equal(0, Get<GridCheckMarksSelection>("CheckMarkSelection").SelectedCount);
    }

    [Fact]
    public void CambiarAño_MovesTheCheckedDocumentsAfterTheConfirmationAndReloads()
    {
        Search();
        Check(1);
        // Answering No to the confirmation leaves the year unchanged.
        Answer(Click("No"));
        Press("CambiarañoBarButtonItem");
        Assert.Equal(2024L, Scalar("SELECT Año FROM gMaestraSAT WHERE NUM_DOC = 1"));

        // Yes, then 2023 in the year dialog. Document 1 leaves the 2024 search, so grouping 1
        // keeps only document 2 at 232.
        Answer(Click("Yes"), Click("Aceptar", 2023));
        Load(() => Press("CambiarañoBarButtonItem"));
        Assert.Equal(2023L, Scalar("SELECT Año FROM gMaestraSAT WHERE NUM_DOC = 1"));
        Assert.Equal("1:1:232 2:1:580", Summary());
    }

    [Fact]
    public void Info_ShowsAndHidesThePreviewOfEachDocument()
    {
        Search();
        GridControl grid = Get<GridControl>("ImportGridControl");
        Press("ShowInfobarButtonItem");
        // The preview shows each document's claves; a second press removes the column.
        Assert.Equal("01010101,84111506", grid.Rows[0].Cells["Preview"].Value);
        Press("ShowInfobarButtonItem");
        Assert.False(grid.Columns.Contains("Preview"));
    }

    [Fact]
    public void Cancelar_MarksTheCheckedDocumentsCancelledLogsThemAndSearchesAgain()
    {
        Search();
        Check(1);
        Answer(Click("Yes"));
        Load(() => Press("CancelarbarButtonItem"));
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM gMaestraSAT WHERE NUM_DOC = 1 AND Cancelado = 1 AND Informacion = 'Cancelado' AND FechaCambioEstatus IS NOT NULL"));
        // The file name comes from serie A and folio 101, and the user is the initials set in the
        // constructor.
        Assert.Equal("Canceladas A101.xml Cancelada OK Clientes JP", string.Join(" ", SqlHelper.ExecuteDatatable("SELECT Proceso, Archivo, Mensaje, Origen, Usuario FROM Aud_Bitacora", Db).Rows[0].ItemArray));
        Assert.Equal("1:1:232 2:1:580", Summary());
    }

    [Fact]
    public void Cancelar_DoesNothingWithEveryRowChecked()
    {
        Search();
        // With every shown row checked, nothing is asked or cancelled, so Answered stays empty.
        // NUM_DOC < 4 leaves out document 4, which is cancelled from the start.
        Check(1, 2);
        Answer(Click("Yes"));
        Press("CancelarbarButtonItem");
        Assert.Empty(Answered);
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM gMaestraSAT WHERE Cancelado = 1 AND NUM_DOC < 4"));
    }

    [Fact]
    public void MostrarCanceladas_TogglesTheCaptionAndTheCancelledDocuments()
    {
        Search();
        Load(() => Press("ShowCancelledbarButtonItem"));
        Assert.Equal("Ocultar canceladas", Get<BarButtonItem>("ShowCancelledbarButtonItem").Caption);
        // Showing cancelled documents adds document 4 to grouping 1: three documents, 116 + 232 +
        // 232 = 580.
        Assert.Equal("1:3:580 2:1:580", Summary());
        Assert.Equal(new[] { 1, 2, 4 }, Documents().Select(d => d.ID));
        Load(() => Press("ShowCancelledbarButtonItem"));
        Assert.Equal("Mostrar canceladas", Get<BarButtonItem>("ShowCancelledbarButtonItem").Caption);
        Assert.Equal(new[] { 1, 2 }, Documents().Select(d => d.ID));
    }
}
