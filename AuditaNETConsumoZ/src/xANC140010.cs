/*
 * Dialog that puts every document in gMaestraInfoList into one grouping and saves each. The caller
 * sets gMaestraInfoList and CurrentSettings before showing it. On load, the spin editor starts at
 * the first document's AgrupacionId. Aceptar then copies the spin value into each document, saves
 * it through CurrentSettings.m_gMaestraBAL with CurrentSettings.FieldsMaestra, and closes with OK.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using LORVAVEX.MINETRA.Satellite.Current.EntityObjects;
using GuardataMaestraInfo = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo;

namespace AuditaNETConsumoZ.Forms
{
    /// <summary>Assigns the checked documents to the grouping chosen, and saves them.</summary>
    public class xANC140010 : Form
    {
        public List<GuardataMaestraInfo> gMaestraInfoList { get; set; }
        public CLS_CurrentSettings CurrentSettings { get; set; }
        readonly SpinEdit AgrupacionSpinEdit = new SpinEdit { Minimum = 0 };

        public xANC140010()
        {
            Text = "Agrupación";
            SimpleButton AceptarSimpleButton = new SimpleButton { Text = "Aceptar" };
            AceptarSimpleButton.Click += AceptarSimpleButton_Click;
            Controls.Add(new FlowLayoutPanel { Dock = DockStyle.Fill, Controls = { new LabelControl { Text = "Agrupación" }, AgrupacionSpinEdit, AceptarSimpleButton } });
            AcceptButton = AceptarSimpleButton;
            ClientSize = new System.Drawing.Size(330, 40);
            StartPosition = FormStartPosition.CenterParent;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Reads index 0, so the list must hold at least one document when the form loads.
            // Documents with other groupings all take the value chosen here.
            AgrupacionSpinEdit.EditValue = gMaestraInfoList[0].AgrupacionId;
        }

        void AceptarSimpleButton_Click(object sender, EventArgs e)
        {
            foreach (GuardataMaestraInfo info in gMaestraInfoList)
            {
                info.AgrupacionId = Convert.ToInt32(AgrupacionSpinEdit.EditValue);
                CurrentSettings.m_gMaestraBAL.Save(info, CurrentSettings.FieldsMaestra);
            }
            DialogResult = DialogResult.OK;
        }
    }
}
