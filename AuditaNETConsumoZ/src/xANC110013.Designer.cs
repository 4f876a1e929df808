namespace AuditaNETConsumoZ.Forms
{
    partial class xANC110013
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.barToolStrip = new System.Windows.Forms.ToolStrip();
            this.AgrupacionBarButtonItem = new DevExpress.XtraBars.BarButtonItem();
            this.CambiarañoBarButtonItem = new DevExpress.XtraBars.BarButtonItem();
            this.ShowInfobarButtonItem = new DevExpress.XtraBars.BarButtonItem();
            this.CancelarbarButtonItem = new DevExpress.XtraBars.BarButtonItem();
            this.ShowCancelledbarButtonItem = new DevExpress.XtraBars.BarButtonItem();
            this.ExportarEspiritbarButtonItem = new DevExpress.XtraBars.BarButtonItem();
            this.TrabajadoresEspiritbarButtonItem = new DevExpress.XtraBars.BarButtonItem();
            this.FiltrosPanel = new System.Windows.Forms.FlowLayoutPanel();
            this.AniolabelControl = new DevExpress.XtraEditors.LabelControl();
            this.AnioSpinEdit = new DevExpress.XtraEditors.SpinEdit();
            this.MeslabelControl = new DevExpress.XtraEditors.LabelControl();
            this.MonthComboBoxEdit = new DevExpress.XtraEditors.ComboBoxEdit();
            this.SearchSimpleButton = new DevExpress.XtraEditors.SimpleButton();
            this.OrigenlabelControl = new DevExpress.XtraEditors.LabelControl();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.ctrL_GeneralAgrupacion1 = new AuditaNETConsumoZ.Controls.CTRL_GeneralAgrupacion();
            this.ImportGridControl = new DevExpress.XtraGrid.GridControl();
            this.ImportGridView = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.MessagesStatusStrip = new System.Windows.Forms.StatusStrip();
            this.ProgramMessageStatusLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.splashScreenManager1 = new DevExpress.XtraSplashScreen.SplashScreenManager();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.SuspendLayout();
            // 
            // barToolStrip
            // 
            this.barToolStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.AgrupacionBarButtonItem,
            this.CambiarañoBarButtonItem,
            this.ShowInfobarButtonItem,
            this.CancelarbarButtonItem,
            this.ShowCancelledbarButtonItem,
            this.ExportarEspiritbarButtonItem,
            this.TrabajadoresEspiritbarButtonItem});
            this.AgrupacionBarButtonItem.Caption = "Agrupación";
            this.AgrupacionBarButtonItem.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.AgrupacionBarButtonItem_ItemClick);
            this.CambiarañoBarButtonItem.Caption = "Cambiar año";
            this.CambiarañoBarButtonItem.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.CambiarañoBarButtonItem_ItemClick);
            this.ShowInfobarButtonItem.Caption = "Info";
            this.ShowInfobarButtonItem.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.ShowInfobarButtonItem_ItemClick);
            this.CancelarbarButtonItem.Caption = "Cancelar";
            this.CancelarbarButtonItem.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.CancelarbarButtonItem_ItemClick);
            this.ShowCancelledbarButtonItem.Caption = "Mostrar canceladas";
            this.ShowCancelledbarButtonItem.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(this.ShowCancelledbarButtonItem_ItemClick);
            this.ExportarEspiritbarButtonItem.Caption = "Exportar Espirit";
            this.ExportarEspiritbarButtonItem.Visibility = DevExpress.XtraBars.BarItemVisibility.Never;
            this.TrabajadoresEspiritbarButtonItem.Caption = "Trabajadores Espirit";
            this.TrabajadoresEspiritbarButtonItem.Visibility = DevExpress.XtraBars.BarItemVisibility.Never;
            // 
            // FiltrosPanel
            // 
            this.FiltrosPanel.AutoSize = true;
            this.FiltrosPanel.Dock = System.Windows.Forms.DockStyle.Top;
            this.FiltrosPanel.Controls.AddRange(new System.Windows.Forms.Control[] {
            this.AniolabelControl,
            this.AnioSpinEdit,
            this.MeslabelControl,
            this.MonthComboBoxEdit,
            this.SearchSimpleButton,
            this.OrigenlabelControl});
            this.AniolabelControl.Text = "Año";
            this.AniolabelControl.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.AnioSpinEdit.Minimum = 2000;
            this.AnioSpinEdit.Width = 70;
            this.MeslabelControl.Text = "Mes";
            this.MeslabelControl.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.SearchSimpleButton.Text = "Buscar";
            this.SearchSimpleButton.Click += new System.EventHandler(this.SearchSimpleButton_Click);
            this.OrigenlabelControl.Anchor = System.Windows.Forms.AnchorStyles.Left;
            // 
            // splitContainer1
            // 
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.splitContainer1.Panel1.Controls.Add(this.ctrL_GeneralAgrupacion1);
            this.splitContainer1.Panel2.Controls.Add(this.ImportGridControl);
            this.ctrL_GeneralAgrupacion1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ctrL_GeneralAgrupacion1.AgrupacionChanged += new System.EventHandler(this.ctrL_GeneralAgrupacion1_AgrupacionChanged);
            // 
            // ImportGridControl
            // 
            this.ImportGridControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ImportGridControl.MainView = this.ImportGridView;
            this.ImportGridView.PreviewFieldName = "ClaveProdServ";
            foreach (string[] campo in new[] {
                new[] { "ID", "Documento", "" }, new[] { "Origen", "Origen", "" }, new[] { "Serie", "Serie", "" }, new[] { "Folio", "Folio", "" },
                new[] { "FechaTimbrado", "Fecha", "d" }, new[] { "TipoComprobante", "Tipo", "" },
                new[] { "RFCEmisor", "RFC emisor", "" }, new[] { "RazonSocialEmisor", "Emisor", "" },
                new[] { "RFCReceptor", "RFC receptor", "" }, new[] { "RazonSocialReceptor", "Receptor", "" },
                new[] { "ClaveNomina", "Clave nómina", "" }, new[] { "TipoNomina", "Tipo nómina", "" },
                new[] { "PeriodicidadPago", "Periodicidad", "" }, new[] { "FechaPago", "Fecha de pago", "d" },
                new[] { "Moneda", "Moneda", "" }, new[] { "TipoDeCambio", "Tipo de cambio", "n4" },
                new[] { "Subtotal", "Subtotal", "c2" }, new[] { "Descuento", "Descuento", "c2" },
                new[] { "Iva", "IVA", "c2" }, new[] { "Total", "Total", "c2" }, new[] { "Informacion", "Información", "" } })
            {
                DevExpress.XtraGrid.Columns.GridColumn column = this.ImportGridView.Columns.AddField(campo[0]);
                column.Name = "col" + campo[0];
                column.Caption = campo[1];
                column.Visible = true;
                column.DisplayFormat.FormatString = campo[2];
                if (campo[2] == "c2")
                {
                    column.SummaryItem.FieldName = campo[0];
                    column.SummaryItem.DisplayFormat = "{0:C}";
                    column.SummaryItem.SummaryType = DevExpress.Data.SummaryItemType.Sum;
                }
            }
            // 
            // MessagesStatusStrip
            // 
            this.MessagesStatusStrip.Items.Add(this.ProgramMessageStatusLabel);
            // 
            // xANC110013
            // 
            this.ClientSize = new System.Drawing.Size(1200, 650);
            this.Controls.Add(this.splitContainer1);
            this.Controls.Add(this.FiltrosPanel);
            this.Controls.Add(this.barToolStrip);
            this.Controls.Add(this.MessagesStatusStrip);
            this.Text = "Auditoría de consumo";
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
            this.splitContainer1.SplitterDistance = 300;
        }

        private System.Windows.Forms.ToolStrip barToolStrip;
        private DevExpress.XtraBars.BarButtonItem AgrupacionBarButtonItem;
        private DevExpress.XtraBars.BarButtonItem CambiarañoBarButtonItem;
        private DevExpress.XtraBars.BarButtonItem ShowInfobarButtonItem;
        private DevExpress.XtraBars.BarButtonItem CancelarbarButtonItem;
        private DevExpress.XtraBars.BarButtonItem ShowCancelledbarButtonItem;
        private DevExpress.XtraBars.BarButtonItem ExportarEspiritbarButtonItem;
        private DevExpress.XtraBars.BarButtonItem TrabajadoresEspiritbarButtonItem;
        private System.Windows.Forms.FlowLayoutPanel FiltrosPanel;
        private DevExpress.XtraEditors.LabelControl AniolabelControl;
        private DevExpress.XtraEditors.SpinEdit AnioSpinEdit;
        private DevExpress.XtraEditors.LabelControl MeslabelControl;
        private DevExpress.XtraEditors.ComboBoxEdit MonthComboBoxEdit;
        private DevExpress.XtraEditors.SimpleButton SearchSimpleButton;
        private DevExpress.XtraEditors.LabelControl OrigenlabelControl;
        private System.Windows.Forms.SplitContainer splitContainer1;
        private AuditaNETConsumoZ.Controls.CTRL_GeneralAgrupacion ctrL_GeneralAgrupacion1;
        private DevExpress.XtraGrid.GridControl ImportGridControl;
        private DevExpress.XtraGrid.Views.Grid.GridView ImportGridView;
        private System.Windows.Forms.StatusStrip MessagesStatusStrip;
        private System.Windows.Forms.ToolStripStatusLabel ProgramMessageStatusLabel;
        private DevExpress.XtraSplashScreen.SplashScreenManager splashScreenManager1;
    }
}
