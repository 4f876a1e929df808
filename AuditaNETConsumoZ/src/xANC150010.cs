/*
 * Dialog that moves every document in gMaestraInfoList to one fiscal year and saves each. The
 * caller sets gMaestraInfoList and gMaestraBal before showing it. On load, the spin editor starts
 * at the first document's Año. Aceptar then writes the chosen year into each document, saves it
 * through gMaestraBal with a new FieldNames instance per document, and closes with OK.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer;
using LORVAVEX.MINETRA.Satellite.Current;
using GuardataMaestraInfo = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo;

namespace AuditaNETConsumoZ.Forms
{
    /// <summary>Moves the checked documents to the fiscal year chosen, and saves them.</summary>
    public class xANC150010 : Form
    {
        public List<GuardataMaestraInfo> gMaestraInfoList { get; set; }
        public CLS_gMaestraBAL gMaestraBal { get; set; }
        public SatelliteType CurrentSatellite { get; set; }
        readonly SpinEdit AnioSpinEdit = new SpinEdit { Minimum = 2000 };

        public xANC150010()
        {
            Text = "Cambiar año";
            SimpleButton AceptarSimpleButton = new SimpleButton { Text = "Aceptar" };
            AceptarSimpleButton.Click += AceptarSimpleButton_Click;
            Controls.Add(new FlowLayoutPanel { Dock = DockStyle.Fill, Controls = { new LabelControl { Text = "Ejercicio" }, AnioSpinEdit, AceptarSimpleButton } });
            AcceptButton = AceptarSimpleButton;
            ClientSize = new System.Drawing.Size(330, 40);
            StartPosition = FormStartPosition.CenterParent;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // The list must not be empty. The editor shows the first document's year even when the
            // others differ.
            AnioSpinEdit.EditValue = gMaestraInfoList[0].Año;
        }

        void AceptarSimpleButton_Click(object sender, EventArgs e)
        {
            foreach (GuardataMaestraInfo info in gMaestraInfoList)
            {
                info.Año = Convert.ToInt32(AnioSpinEdit.EditValue);
                gMaestraBal.Save(info, new GuardataMaestraInfo.FieldNames());
            }
            DialogResult = DialogResult.OK;
        }
    }
}
