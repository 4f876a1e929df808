// Stand-in for DevExpress's editors, which are not served: each a thin subclass of the nearest
// Windows Forms control, with the members that the program calls.
using System;
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class SpinEdit : NumericUpDown
    {
        public SpinEdit()
        {
            // Caps every editor at 9999, and as a NumericUpDown it throws when EditValue is set
            // outside Minimum to Maximum. DevExpress's SpinEdit leaves the value unlimited while
            // its MinValue and MaxValue are both 0.
            Maximum = 9999;
        }

        public object EditValue
        {
            get { return Value; }
            set { Value = Convert.ToDecimal(value); }
        }
    }

    public class ComboBoxEdit : ComboBox
    {
        public ComboBoxEdit()
        {
            DropDownStyle = ComboBoxStyle.DropDownList;
        }
    }

    public class SimpleButton : Button
    {
    }

    public class LabelControl : Label
    {
        public LabelControl()
        {
            AutoSize = true;
        }
    }
}

namespace DevExpress.XtraBars
{
    public enum BarItemVisibility { Always, Never }

    public delegate void ItemClickEventHandler(object sender, ItemClickEventArgs e);

    public class ItemClickEventArgs : EventArgs
    {
        public ItemClickEventArgs(BarButtonItem item)
        {
            Item = item;
        }

        public BarButtonItem Item { get; private set; }
    }

    /// <summary>A bar button: a tool strip button that raises ItemClick.</summary>
    public class BarButtonItem : ToolStripButton
    {
        public event ItemClickEventHandler ItemClick;

        public string Caption
        {
            get { return Text; }
            set { Text = value; }
        }

        public BarItemVisibility Visibility
        {
            get { return Available ? BarItemVisibility.Always : BarItemVisibility.Never; }
            set { Available = value == BarItemVisibility.Always; }
        }

        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            if (ItemClick != null) ItemClick(this, new ItemClickEventArgs(this));
        }
    }
}

namespace DevExpress.XtraSplashScreen
{
    /// <summary>Shows a small wait window with a description over the program.</summary>
    public class SplashScreenManager : System.ComponentModel.Component
    {
        Form waitForm;

        public bool IsSplashFormVisible
        {
            get { return waitForm != null && waitForm.Visible; }
        }

        public void ShowWaitForm()
        {
            waitForm = new Form { FormBorderStyle = FormBorderStyle.FixedToolWindow, Text = "Espere...", Width = 320, Height = 90, StartPosition = FormStartPosition.CenterScreen, TopMost = true, ShowInTaskbar = false };
            waitForm.Controls.Add(new Label { Dock = DockStyle.Fill, TextAlign = System.Drawing.ContentAlignment.MiddleCenter });
            waitForm.Show();
        }

        public void SetWaitFormDescription(string text)
        {
            waitForm.Controls[0].Text = text;
        }

        public void CloseWaitForm()
        {
            waitForm.Close();
            waitForm = null;
        }
    }
}
