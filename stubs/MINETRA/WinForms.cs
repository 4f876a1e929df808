// Stand-in for the maker's LORVAVEX.MINETRA.WinForms helpers, which are not to be had: the grid's
// check-mark selection (a column of check boxes; its header checks or clears every row) and the
// loading splash.
using System.Collections.Generic;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraSplashScreen;

namespace LORVAVEX.MINETRA.WinForms
{
    public class GridCheckMarksSelection
    {
        readonly GridView view;
        readonly List<object> selection = new List<object>();

        public GridCheckMarksSelection(GridView view)
        {
            this.view = view;
            view.CheckMarks = this;
        }

        public int SelectedCount
        {
            get { return selection.Count; }
        }

        public bool IsSelectedAll
        {
            get { return view.GridControl.Rows.Count > 0 && selection.Count == view.GridControl.Rows.Count; }
        }

        public object GetSelectedRow(int index)
        {
            return selection[index];
        }

        internal bool IsSelected(object row)
        {
            return selection.Contains(row);
        }

        public void SelectRow(int rowHandle, bool select)
        {
            object row = view.GridControl.Rows[rowHandle].DataBoundItem;
            selection.Remove(row);
            if (select) selection.Add(row);
            view.GridControl.Invalidate();
        }

        public void ClearSelection()
        {
            selection.Clear();
            view.GridControl.Invalidate();
        }
    }

    public static class LoadingSplash
    {
        static readonly SplashScreenManager manager = new SplashScreenManager();

        public static void Show(string description)
        {
            if (!manager.IsSplashFormVisible) manager.ShowWaitForm();
            manager.SetWaitFormDescription(description);
        }

        public static void Hide()
        {
            if (manager.IsSplashFormVisible) manager.CloseWaitForm();
        }
    }
}
